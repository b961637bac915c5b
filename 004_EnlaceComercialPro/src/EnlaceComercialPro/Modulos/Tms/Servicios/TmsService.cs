/*
 * Holds the business rules and data access for freight trips. Static helpers turn free text into
 * catalogue values, digit strings and valid tax rates, and these feed the async methods that read
 * and write trips, settings, expenses and payroll operators through Dapper. Each query opens its
 * own short-lived SQL connection, so no connection or transaction is shared between calls. The
 * chain from phone to active trip goes from UltimosDiezDigitos to OperadorPorTelefonoAsync to
 * ViajeActivoDeChoferAsync. CalcularResumen is pure computation over a trip and its expenses, with
 * the tax rate passed in by the caller.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios
{
    public sealed partial class TmsService : ITmsService
    {
        private readonly IConnectionStringAccessor _cs;
        private readonly ILogger<TmsService> _logger;
        /// <summary>
        /// The connection string is read again on every access, and each method wraps its own
        /// SqlConnection in a using so it is disposed when the method returns.
        /// </summary>
        private string Conn => _cs.GetConexionIBC();

        public TmsService(IConnectionStringAccessor cs, ILogger<TmsService> logger)
        { _cs = cs; _logger = logger; }

        /// <summary>Normaliza un estado al catálogo oficial, ignorando mayúsculas y
        /// espacios. Devuelve el valor canónico de <see cref="EstadosViaje"/> o
        /// <c>null</c> si <paramref name="estado"/> no pertenece a él.</summary>
        public static string NormalizarEstado(string estado)
        {
            // Null input is treated as an empty string, and the match is against EstadosViaje,
            // returning the catalogue's own spelling rather than the caller's casing.
            string s = (estado ?? "").Trim();
            foreach (var e in EstadosViaje)
                if (e.Equals(s, StringComparison.OrdinalIgnoreCase)) return e;
            return null;
        }

        /// <summary>Motivo por el que este <paramref name="v"/> NO puede editarse a
        /// nivel servicio, o <c>null</c> si sí es editable. Encapsula la regla de
        /// negocio "bloqueo estructural" para que la compartan los guards del
        /// servicio (<see cref="GuardarViajeAsync"/>), las pantallas y los agentes de
        /// voz. Precedencia: Finalizado antes que Cancelado antes que Liquidado.</summary>
        public static string MotivoNoEditable(TmsViaje v)
        {
            if (v == null) return "Viaje no encontrado.";
            // A state outside the catalogue keeps its raw text, so the two state checks below
            // still run against it instead of a null.
            string est = NormalizarEstado(v.Estado) ?? (v.Estado ?? "");
            if (est.EqualsIC("Finalizado"))
                return "Está finalizado; no se puede editar.";
            if (est.EqualsIC("Cancelado"))
                return "Está cancelado; no se puede editar.";
            // A LiquidacionId of zero or below counts as not settled. Because Finalizado and
            // Cancelado are checked first, a finished trip that is also settled reports
            // "finalizado".
            if (v.LiquidacionId.HasValue && v.LiquidacionId.Value > 0)
                return "Ya está liquidado; no se puede editar.";
            return null;
        }

        /// <summary>Versión async por id: carga el viaje y delega en
        /// <see cref="MotivoNoEditable(TmsViaje)"/>.</summary>
        public async Task<string> MotivoNoEditableAsync(int viajeId)
        {
            // A missing trip comes back as null here, and MotivoNoEditable turns that into the
            // "not found" reason instead of allowing the edit.
            var v = await ObtenerViajeAsync(viajeId);
            return MotivoNoEditable(v);
        }

        /// <summary>Normaliza un concepto al catálogo oficial, ignorando acentos,
        /// mayúsculas y espacios. Si el concepto no coincide con ninguno de
        /// <see cref="Conceptos"/>, cae al valor por defecto <c>"Otros"</c> y nunca
        /// devuelve <c>null</c>/<c>""</c>.</summary>
        public static string NormalizarConcepto(string concepto)
        {
            // Accents and case are stripped from both sides before comparing, so "comision teg"
            // finds the catalogue entry "Comisión TEG".
            string s = QuitarAcentos((concepto ?? "").Trim()).ToLowerInvariant();
            if (s.Length == 0) return "Otros";
            foreach (var c in Conceptos)
                if (QuitarAcentos(c).ToLowerInvariant() == s) return c;
            return "Otros";
        }

        /// <summary>Extrae los últimos 10 dígitos (cifras) de un número de
        /// teléfono. Ignora formatos como <c>+52</c>, espacios y paréntesis.
        /// Devuelve <c>null</c> si no hay al menos 10 dígitos disponibles.</summary>
        public static string UltimosDiezDigitos(string telefono)
        {
            if (string.IsNullOrWhiteSpace(telefono)) return null;
            // Worked example: "+52 (55) 1234-5678" keeps the digits "525512345678" (12 of them),
            // and the last ten give "5512345678".
            string digitos = new string(telefono.Where(char.IsDigit).ToArray());
            if (digitos.Length < 10) return null;
            return digitos.Substring(digitos.Length - 10);
        }

        /// <summary>Recorta una cadena a un máximo de caracteres. Devuelve
        /// <c>null</c> si la cadena de entrada es <c>null</c>.</summary>
        public static string Recortar(string s, int max)
            => s == null ? null : (s.Length <= max ? s : s.Substring(0, max));

        /// <summary>Valida/normaliza la tasa de IVA: si es <c>0</c> (o negativa) o
        /// rebasa <c>0.50</c> (50%), devuelve el default <c>0.16</c>. En caso
        /// contrario devuelve la tasa tal cual.</summary>
        public static decimal TasaIvaValida(decimal tasa)
        {
            // Worked examples: 0.08 is returned unchanged, 0.50 is the largest rate kept, and 0,
            // -0.1 or 0.6 all become 0.16.
            if (tasa <= 0m || tasa > 0.50m) return 0.16m;
            return tasa;
        }

        /// <summary>Devuelve la tasa de IVA efectiva a partir de la configuración:
        /// valida <see cref="TmsConfig.TasaIvaCostos"/> y aplica el default si es
        /// inválida.</summary>
        public static decimal TasaIvaValida(TmsConfig c)
            => TasaIvaValida(c?.TasaIvaCostos ?? 0.16m);

        /// <summary>
        /// "5512345678" becomes "***5678"; null or anything shorter than four characters gives the
        /// fixed "****".
        /// </summary>
        private static string EnmascararTelefono(string ult10) { if (!(ult10 != null && ult10.Length >= 4)) { return "****"; } return "***" + ult10.Substring(ult10.Length - 4); }

        public Task<List<TmsViaje>> ListarViajesAsync(string estado = null, int top = 200)
        {
            // With estado null the WHERE clause is left out and every state is listed. Otherwise
            // the filter is an exact match on the stored text, with results newest first and
            // capped at top rows. WaTelefono takes the column from the trip's earliest message by
            // Id.
            return Consultar();async Task<List<TmsViaje>> Consultar()
            {
                string orden = " ORDER BY v.Id DESC",
                sql = "SELECT TOP (@top) v.*, (SELECT TOP 1 m.FakePhone FROM TmsMensajes m WHERE m.ViajeId=v.Id ORDER BY m.Id) AS WaTelefono "
                + "FROM TmsViajes v " + (estado != null ? "WHERE v.Estado=@st" : "") + " ",
                consulta = sql
                + orden; using var cn = new SqlConnection(Conn);
                var lista = (await cn.QueryAsync<TmsViaje>(consulta, new { st = estado, top })).ToList();
                // Every loaded trip is run through Normalizar before it is returned, the same as
                // in the single-trip loaders.
                foreach (var viaje in lista) viaje.Normalizar();return lista;
            }
        }

        public async Task<TmsViaje> ObtenerViajeAsync(int id)
        {
            // Normalizar runs only when a row was found; a missing id gives null.
            var v = await Consultar(); v?.Normalizar(); return v;

            async Task<TmsViaje> Consultar()
            {
                using var cn = new SqlConnection(Conn);
                return await cn.QuerySingleOrDefaultAsync<TmsViaje>(@"SELECT v.*, (SELECT TOP 1 m.FakePhone FROM TmsMensajes m
WHERE m.ViajeId = v.Id ORDER BY m.Id) AS WaTelefono FROM TmsViajes v WHERE v.Id=@id", new { id });
            }
        }

        /// <summary>Resuelve el chofer activo de un número ya en últimos-10-dígitos
        /// (como devuelven OperadorPorTelefonoAsync/EsOperadorActivoAsync) tomando
        /// el viaje NO cerrado más reciente — el id=@opid secundario de la query
        /// es defensa en profundidad por si dos operadores compartieran el mismo
        /// descriptor.</summary>
        public async Task<TmsViaje> ViajeActivoDeChoferAsync(string telefono)
        {
            // The same string feeds both the operator lookup, which reduces it to ten digits, and
            // the @ult10 comparison in SQL. So it must already be in last-ten-digit form, or the
            // subquery finds no operator.
            if (telefono == null) return null; var ult10 = telefono;
            var op = await OperadorPorTelefonoAsync(ult10);
            if (op is not { } operador) return null;
            int opid = operador.Id;
            using var cn = new SqlConnection(Conn);
            // The subquery ties OperadorId to the operator resolved above only if that operator's
            // cleaned WhatsApp still equals @ult10. The outer query takes the highest Id whose
            // state is neither Finalizado nor Liquidado.
            var v = await cn.QueryFirstOrDefaultAsync<TmsViaje>(@"SELECT TOP 1 * FROM TmsViajes WHERE OperadorId=(SELECT id FROM Nomina_Operadores WHERE id=@opid AND RIGHT(REPLACE(REPLACE(REPLACE(ISNULL(WhatsApp,''),'+',''),' ',''),'-',''),10)=@ult10) AND Estado NOT IN (N'Finalizado',N'Liquidado') ORDER BY Id DESC", new { opid, ult10 });
            v?.Normalizar();
            return v;
        }

        public async Task ActualizarEstadoAsync(int viajeId, string estado)
        {
            using var cn = new SqlConnection(Conn);
            // The state is stored exactly as passed; nothing here normalises it or consults
            // MotivoNoEditable.
            await cn.ExecuteAsync("UPDATE TmsViajes SET Estado=@e WHERE Id=@id", new { e = estado, id = viajeId });
        }

        public async Task<TmsConfig> GetConfigAsync()
        {
            using var cn = new SqlConnection(Conn);
            // Settings live in the single row with Id=1; if that row is missing, a
            // default-constructed TmsConfig is returned instead of null.
            return await cn.QuerySingleOrDefaultAsync<TmsConfig>("SELECT * FROM TmsConfig WHERE Id=1") ?? new TmsConfig();
        }

        public async Task GuardarConfigAsync(TmsConfig c, string usuario)
        {
            using var cn = new SqlConnection(Conn);
            // MERGE upserts row 1, and the tax rate goes through TasaIvaValida before it is
            // stored. Only the update branch sets ActualizadoEl; the insert branch does not list
            // that column.
            await cn.ExecuteAsync(@"MERGE TmsConfig AS d USING (SELECT 1 AS Id) AS s ON d.Id=s.Id
WHEN MATCHED THEN UPDATE SET SueldoBase=@SueldoBase,CuotaSemanal=@CuotaSemanal,DiasCicloNomina=@DiasCicloNomina,MantenimientoPorKm=@MantenimientoPorKm,FechaInicioSemanaCuota=@FechaInicioSemanaCuota,TasaIvaCostos=@TasaIvaCostos,ActualizadoEl=SYSUTCDATETIME(),ActualizadoPor=@actualizadoPor
WHEN NOT MATCHED THEN INSERT(Id,SueldoBase,CuotaSemanal,DiasCicloNomina,MantenimientoPorKm,FechaInicioSemanaCuota,TasaIvaCostos,ActualizadoPor) VALUES(1,@SueldoBase,@CuotaSemanal,@DiasCicloNomina,@MantenimientoPorKm,@FechaInicioSemanaCuota,@TasaIvaCostos,@actualizadoPor);",
                new { c.SueldoBase, c.CuotaSemanal, c.DiasCicloNomina, c.MantenimientoPorKm, c.FechaInicioSemanaCuota, TasaIvaCostos = TasaIvaValida(c.TasaIvaCostos), actualizadoPor = usuario });
        }

        /// <summary>Resumen del viaje: proyectado vs real por concepto, utilidad
        /// proyectada y real, y porcentaje de salidas respaldadas por gastos
        /// conciliados.</summary>
        public TmsResumen CalcularResumen(TmsViaje v, List<TmsGastoReal> gastos, decimal tasaIva)
        {
            // A null expense list is treated as empty. The rate is then stamped on each item of
            // the caller's list in place, before any Neto is read.
            gastos ??= new();
            decimal tasa = TasaIvaValida(tasaIva);
            foreach (var gasto in gastos) gasto.TasaIvaAplicada = tasa;

            var r = new TmsResumen();
            foreach (string concepto in Conceptos)
            {
                decimal proy = ProyectadoDeConcepto(v, concepto);
                // An expense counts toward a line only when its trimmed Concepto equals the
                // catalogue entry exactly, accents and case included. Other expenses add to no
                // line, though they still count in the backing percentage below.
                var list = gastos.Where(g => (g.Concepto ?? "").Trim() == concepto).ToList();
                decimal real = list.Sum(g => g.Neto);
                bool est = false;

                // The two income-type concepts never show less than projected. With no expenses,
                // or a real of 4000 against a projection of 5000, Real becomes 5000 and the line
                // is marked Estimado.
                if (list.Count == 0 && (concepto == "Cobro al cliente" || concepto == "Comisión TEG"))
                {
                    real = proy;
                    est = true;
                }
                else if ((concepto == "Cobro al cliente" || concepto == "Comisión TEG") && real < proy)
                {
                    real = proy;
                    est = true;
                }

                r.Conceptos.Add(new TmsResumen.Linea
                {
                    Concepto = concepto,
                    Proyectado = proy,
                    Real = real,
                    Variacion = real - proy,
                    Estimado = est
                });
            }

            // v must not be null. Projected cost and quoted price come from the trip totals, while
            // real cost is the sum of the line values above, including any raised income lines.
            r.CostoProyectado = v.ProySubtotal;
            r.CostoReal = r.Conceptos.Sum(l => l.Real);
            r.PrecioCotizado = v.ProyTotal;
            r.TieneCobrado = v.MontoCobrado.HasValue && v.MontoCobrado.Value > 0;
            r.UtilidadEsEstimada = !r.TieneCobrado;
            r.Cobrado = v.MontoCobrado ?? 0;
            r.UtilidadProyectada = r.PrecioCotizado - r.CostoProyectado;
            // Worked example: quoted 12000, real cost 9000 and nothing collected give a real
            // profit of 3000 flagged as estimated. If 11000 had been collected, the profit would
            // be 2000.
            r.UtilidadReal = (r.TieneCobrado ? r.Cobrado : r.PrecioCotizado) - r.CostoReal;
            r.VariacionCosto = r.CostoReal - r.CostoProyectado;

            decimal confirmados = gastos.Where(g => g.Conciliado).Sum(g => g.Importe);
            decimal totalSalidas = gastos.Sum(g => g.Importe);
            // Worked example: gross amounts of 1000 (reconciled), 500 (reconciled) and 500 give
            // 1500/2000 = 75.0. With no gross total the result is 0, which avoids dividing by
            // zero.
            r.PctRespaldado = totalSalidas > 0 ? Math.Round(confirmados / totalSalidas * 100m, 1) : 0;
            r.TasaIvaCostos = tasa;
            r.CostoRealTieneEstimados = gastos.Any(g => g.NetoEstimado);
            return r;
        }

        public async Task<TmsGastoReal> GastoBasicoAsync(int gastoId)
        {
            using var cn = new SqlConnection(Conn);
            // Returns null when no expense has that id.
            return await cn.QueryFirstOrDefaultAsync<TmsGastoReal>("SELECT g.* FROM TmsGastosReales g WHERE g.Id=@id", new { id = gastoId });
        }

        /// <summary>Busca un operador de nómina por su WhatsApp comparando los
        /// últimos 10 dígitos (ignorando formato). Devuelve el id y nombre del
        /// operador encontrado, o <c>null</c> si no hay coincidencia.</summary>
        public async Task<(int Id, string Nombre)?> OperadorPorTelefonoAsync(string telefono)
        {
            string ult10 = UltimosDiezDigitos(telefono);
            // Fewer than ten digits returns null without opening a connection.
            if (ult10 == null) return null;
            using var cn = new SqlConnection(Conn);
            // On the SQL side, only '+', spaces and hyphens are stripped from WhatsApp before
            // taking its last ten characters. When several operators match, the first row returned
            // wins.
            return await cn.QueryFirstOrDefaultAsync<(int Id, string Nombre)?>(
                @"SELECT CONVERT(INT, id) AS Id, Nombre FROM Nomina_Operadores WHERE RIGHT(REPLACE(REPLACE(REPLACE(ISNULL(WhatsApp,''),'+',''),' ',''),'-',''),10)=@ult10",
                new { ult10 });
        }

        /// <summary>Quita los acentos (marcas diacríticas) de una cadena.
        /// Devuelve <c>""</c> si la entrada es nula o vacía.</summary>
        private static string QuitarAcentos(string s)
        {
            if (string.IsNullOrEmpty(s)) return "";
            // FormD splits "é" into "e" plus a combining mark. Dropping NonSpacingMark characters
            // and recomposing to FormC turns "Comisión" into "Comision".
            string formaD = s.Normalize(NormalizationForm.FormD);
            var sb = new StringBuilder(formaD.Length);
            foreach (char ch in formaD)
                if (CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark) sb.Append(ch);
            return sb.ToString().Normalize(NormalizationForm.FormC);
        }

        /// <summary>Separa un texto en palabras sin acentos y en mayúsculas,
        /// descartando las palabras vacías de <c>axtd</c>.</summary>
        private static HashSet<string> Tokens(string s)
        {
            var set = new HashSet<string>(StringComparer.Ordinal);
            // Words are split on single spaces only and upper-cased after removing accents. Any
            // word listed in axtd is skipped, and repeated words collapse into one entry because
            // the result is a set.
            foreach (string palabra in QuitarAcentos(s ?? "").ToUpperInvariant().Split(" ", StringSplitOptions.RemoveEmptyEntries))
                if (palabra.Length > 0 && !s_stop.Contains(palabra)) set.Add(palabra);
            return set;
        }
    }
}
