/*
 * Runs the pre-payroll pass for one entity and supplies the helpers it relies on. Ejecutar
 * rebuilds the shared sugirePeriodoPreNomina period through Pe_SugerirCalendario and files pending
 * approval rows for shifted check-ins. It then stops the run if the client offset pushes the
 * captured start time into the future, and hands the period to Ejecutar1Intento in simulated or
 * real mode; its finally block always rebuilds the screen summary and appends a timing line. Other
 * helpers read a per-entity fiscal policy with per-field fallbacks, turn pending fixed concepts
 * and overtime into engine rows, match a calculated period by start date or overlap, and derive
 * time offsets from the X-TZ-Offset-Minutes request header. Offsets are written to the tediAws
 * column of the check-in debug table by PersistirDifAut and read back by the private
 * ObtenerDiferenciaHorariaEnHoras, so the write must come first; sugirePeriodoPreNomina, BMSG, the
 * static TimeServidor and a_diferenciaHorariaTZ are shared across calls.
 */
using System.Collections.ObjectModel;
using Dapper;
using Microsoft.Data.SqlClient;
using QuareNo.Core.Transaccion.Portables.Entities;
using QuareNo.Core.Transaccion.Portables.Enums;
using QuareNo.DataAccess.Transaccion.Portables.Repositories;
using QuareNo.Motor.Nomina;
using QuareNo.Motor.Fiscal;
using QuareNo.Logica.Nomina;
using EnlaceComercialPro.Modulos.Nomina.DTOs;
using EnlaceComercialPro.Modulos.Nomina.Repositorios;
using System.Text.Encodings.Web;
using System.Text.Json;
using QuareNo.Motor.Sat;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Nomina.Servicios.Calendario;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    public sealed partial class MotorPrenomina
    {
        private const long RECIBO_ID_OFFSET = 1_000_000_000L;

        /// <summary>
        /// Instance state rather than a local, so its value carries over between calls made on the
        /// same MotorPrenomina object; it starts at zero for each new engine.
        /// </summary>
        private decimal _vacaDiasDelPeriodoAplicados = 0m; // para no duplicar por empleado/periodo


        #region PRIVADOS
        #region CONEXIÓN
        /// <summary>
        /// Returns PoliticaFiscalDefault() without querying when entidadId is zero or negative,
        /// when no adEmpresas row matches, or when anything in the try throws (opening the
        /// connection, the query, or a Convert call on a non-numeric value); only a found row
        /// yields a policy built field by field below.
        /// </summary>
        private static FiscalPolicy CargarPoliticaFiscalPorEntidad(NominaDbContext ctx, int entidadId)
        {
            if (entidadId <= 0) return PoliticaFiscalDefault();

            try
            {
                using var conn = ctx.CrearConexion();
                conn.Open();

                // Si no existe algo, cae por default y NO truena.
                var rows = conn.Query<dynamic>(@"
SELECT TOP 1
    Subsidio_Portalquincenal AS SubsidioPortalQuincenal,
    Subsidio_Portalmensual   AS SubsidioPortalMensual,
    PorcentajeIMSS           AS PorcentajeIMSS,
    PorcentajeINFONAVIT       AS PorcentajeInfonavit,
    InfonavitVSM             AS InfonavitVsm,
    Umadiario                AS UmaDiario
FROM adEmpresas
WHERE EntidadId = @E;", new { E = entidadId }).ToList();

                if (rows.Count == 0) return PoliticaFiscalDefault();

                var r = rows[0];
                // Reads the dynamic row through its IDictionary view; a failed cast, a missing key
                // or a NULL column returns def, while a value Convert.ToDecimal cannot handle
                // throws into the outer catch and replaces the whole policy with the default.
                decimal GetDec(string key, decimal def)
                {
                    var d = r as IDictionary<string, object?>;
                    if (d is null || !d.TryGetValue(key, out var v) || v is null) return def;
                    return Convert.ToDecimal(v);
                }

                // Same lookup as GetDec but through Convert.ToInt32, used only for InfonavitVsm; a
                // stored decimal 2.6 becomes 3 under Convert's rounding.
                int GetInt(string key, int def)
                {
                    var d = r as IDictionary<string, object?>;
                    if (d is null || !d.TryGetValue(key, out var v) || v is null) return def;
                    return Convert.ToInt32(v);
                }

                // The literals apply one field at a time when that column is NULL, so a row whose
                // columns are all NULL yields exactly these literals rather than
                // PoliticaFiscalDefault().
                return new FiscalPolicy
                {
                    SubsidioPortalQuincenal = GetDec("SubsidioPortalQuincenal", 382.57m),
                    SubsidioPortalMensual = GetDec("SubsidioPortalMensual", 825.80m),
                    PorcentajeIMSS = GetDec("PorcentajeIMSS", 6.8m),
                    PorcentajeInfonavit = GetDec("PorcentajeInfonavit", 10m),
                    InfonavitVsm = GetInt("InfonavitVsm", 0),
                    UmaDiario = GetDec("UmaDiario", 99.5m),
                };

            }
            catch
            {
                return PoliticaFiscalDefault();
            }
        }


        /// <summary>
        /// A row counts as subsidy either by its PerTip text (trimmed, case-insensitive, exactly
        /// SUBSIDIO) or by a concept name containing both SUBSIDIO and ART anywhere in any case; a
        /// name "Subsidio Art 8" matches, while "SUBSIDIO AL EMPLEO" alone does not, since it holds
        /// no ART.
        /// </summary>
        private static bool EsSubsidioRenglon(ItemNomina it)
        {
            var tipo = (it.PerTip ?? "").Trim().ToUpperInvariant();
            if (tipo == "SUBSIDIO") return true;

            var name = (ObtenerNombreConcepto(it) ?? "").Trim();
            return name.Contains("SUBSIDIO", StringComparison.OrdinalIgnoreCase) && name.Contains("ART", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Copies the six policy values into a new object; all six are value types, so later
        /// changes to the copy never reach src.
        /// </summary>
        private static FiscalPolicy CloneFiscal(FiscalPolicy src) => new()
        {
            SubsidioPortalQuincenal = src.SubsidioPortalQuincenal,
            SubsidioPortalMensual = src.SubsidioPortalMensual,
            PorcentajeIMSS = src.PorcentajeIMSS,
            PorcentajeInfonavit = src.PorcentajeInfonavit,
            InfonavitVsm = src.InfonavitVsm,
            UmaDiario = src.UmaDiario
        };

        /// <summary>
        /// Builds a new policy where each company value wins only when strictly positive; a
        /// negative company value also falls back. For example empresa.InfonavitVsm = 3 keeps 3,
        /// while empresa.UmaDiario = -1 takes def.UmaDiario.
        /// </summary>
        private static FiscalPolicy MergeFiscal(FiscalPolicy def, FiscalPolicy empresa)
        {
            // Si viene 0 (porque falta columna o no existe override), cae a default.
            decimal D(decimal a, decimal b) => a > 0 ? a : b;
            int I(int a, int b) => a > 0 ? a : b;

            return new FiscalPolicy
            {
                SubsidioPortalQuincenal = D(empresa.SubsidioPortalQuincenal, def.SubsidioPortalQuincenal),
                SubsidioPortalMensual = D(empresa.SubsidioPortalMensual, def.SubsidioPortalMensual),
                PorcentajeIMSS = D(empresa.PorcentajeIMSS, def.PorcentajeIMSS),
                PorcentajeInfonavit = D(empresa.PorcentajeInfonavit, def.PorcentajeInfonavit),
                InfonavitVsm = I(empresa.InfonavitVsm, def.InfonavitVsm),
                UmaDiario = D(empresa.UmaDiario, def.UmaDiario)
            };
        }

        #endregion
        #region CALENDARIO
        /// <summary>
        /// Derives the period from FechaBase and TipoPeriodo alone: the start is the base date with
        /// its time dropped, the end depends on the type, and the pay date comes from
        /// ObtenerFechaPagoDesdeCalendario; nothing is written.
        /// </summary>
        private ResultadoCalendario Pe_SugerirCalendario(PreNominaSugerirCalendarioRequest req)
        {
            var fechaDesde = req.FechaBase.Date;

            // The type is trimmed and upper-cased before the switch; switch string cases compare
            // ordinally, so a TipoPeriodoNomina constant matches only if its value is already
            // upper case, and anything else goes to MotorPrenominaFechas.CalcularPeriodoPago.
            var tipoPeriodo = (req.TipoPeriodo ?? "").Trim().ToUpperInvariant();
            // Monthly ends the day before the same day of the next month (a base on the 15th ends
            // on the 14th of the next month); vacation ends the day before the same day one year
            // later.
            var fechaHasta = tipoPeriodo switch
            {
                TipoPeriodoNomina.Nomina_Mensual => fechaDesde.AddMonths(1).AddDays(-1),
                TipoPeriodoNomina.Periodo_Vacaciones => fechaDesde.AddYears(1).AddDays(-1),
                _ => MotorPrenominaFechas.CalcularPeriodoPago(fechaDesde, tipoPeriodo),
            };

            var fechaPago = ObtenerFechaPagoDesdeCalendario(tipoPeriodo, fechaDesde, fechaHasta);
            // The id joins the upper-cased type with both dates as yyyyMMdd, so type X from the
            // 15th to the 14th of the next month reads X-yyyyMMdd-yyyyMMdd; a blank type still
            // leaves the leading dash.
            var periodoId = $"{tipoPeriodo}-{fechaDesde:yyyyMMdd}-{fechaHasta:yyyyMMdd}";

            return new ResultadoCalendario
            {
                PeriodoId = periodoId,
                FechaDesde = fechaDesde,
                FechaHasta = fechaHasta,
                FechaPago = fechaPago,
            };
        }

        /// <summary>
        /// Intenta usar el calendario (DetallePeriodoCalendarioSolicitud TipoDia=NORMAL) para fijar FechaPago.
        /// Si no lo encuentra, usa la regla fija de días de pago.
        /// </summary>
        private DateTime ObtenerFechaPagoDesdeCalendario(string tipoPeriodo, DateTime desde, DateTime hasta)
        {
            // Any exception from the period lookup or from ListarNormales is swallowed and ends in
            // the fixed-offset rule at the bottom, so calendar problems never make this method
            // throw.
            try
            {
                var periodost = Pers_ObtenerPeriodoCalendario(tipoPeriodo, desde, hasta);
                // No calendar period covering exactly this range means the pay date is desde plus
                // ObtenerDiasHastaPago days.
                if (periodost is null)
                    return desde.AddDays(ObtenerDiasHastaPago(tipoPeriodo));

                // Si el provider pudo resolver, usamos eso.
                // Buscamos el primer día NORMAL dentro del rango del periodo.
                var normales = Prs_CalendarioProvider.ListarNormales(_ctx, _entidadId, periodost.Anio, periodost.NumeroPeriodo)
                                .ToList();

                // Last() takes the final element in whatever order ListarNormales returns; an
                // empty list falls through to the fixed rule below just like a missing period.
                if (normales.Count > 0)
                {
                    // Regla simple: pago = último día NORMAL
                    return normales.Last();
                }
            }
            catch
            {
                // fallback silencioso
            }

            return desde.AddDays(ObtenerDiasHastaPago(tipoPeriodo));
        }
        /// <summary>
        /// Intenta resolver un PeriodoCalendario existente cubriendo exactamente [desde, hasta].
        /// No crea periodos.
        /// </summary>
        private Ceom_PeriodoCalendario? Pers_ObtenerPeriodoCalendario(string tipoPeriodo, DateTime desde, DateTime hasta)
        {
            // The type is lower-cased here before PeriodicidadParser.Parse, so callers may pass it
            // in any case.
            var tip = (tipoPeriodo ?? "").Trim().ToLowerInvariant();
            var frecuencia = PeriodicidadParser.Parse(tip);

            var anioDesde = desde.Year;
            var anioHasta = hasta.Year;

            // When the range stays inside one year, the context lookup alone decides the match and
            // no boundary check follows.
            if (anioDesde == anioHasta)
                return _ctx.Prs_ObtenerPeriodoCalendario(_entidadId, anioDesde, frecuencia, desde, hasta);

            // A range running from late December into early January is looked up once under each
            // year; both lookups must return a period before the boundary checks below run.
            var periodoIni = _ctx.Prs_ObtenerPeriodoCalendario(_entidadId, anioDesde, frecuencia, desde, hasta);
            var periodoFin = _ctx.Prs_ObtenerPeriodoCalendario(_entidadId, anioHasta, frecuencia, desde, hasta);

            if (periodoIni is null) return null;
            if (periodoFin is null) return null;

            // si alguno de los dos no matchea exactamente el rango, lo consideramos “no cubierto”
            if (MiscUtiles.normaliza(periodoIni.FechaInicio) != desde.Date) return null;
            // The end of the second-year period must equal hasta after normaliza, mirroring the
            // start check on the first-year period.
            if (MiscUtiles.normaliza(periodoFin.FechaFin) != hasta.Date) return null;

            // The first-year period is returned, so the caller's Anio and NumeroPeriodo refer to
            // the year the range starts in.
            return periodoIni;
        }


        #endregion
        #region NECESARIOS

        /// <summary>
        /// Lee PreNominaConceptoFijo y los convierte al formato unificado del motor
        /// (Percepciones=1, Deducciones=2, Subsidios=10), con el NOMBRE del concepto.
        /// Incluye SUBSIDIO desde ConceptoFijoId = -2.
        /// </summary>
        private List<ItemNomina> Pe_LeerConceptoFijos(
        int empleadoId,
        int perTipo,
        string? periodoId,
        int prelectoraId,
        string operador,
        bool operarReal,
        DateTime ejecutadoEn)
        {
            // A non-positive employee id returns an empty list without the schema check or a
            // connection.
            var resultado = new List<ItemNomina>();
            if (empleadoId <= 0) return resultado;

            // Runs the schema check first so the query below meets the tables and columns it
            // expects.
            _ctx.EnsureSchemaPrenominaConceptosFijosOcalc();

            using var conn = _ctx.CrearConexion();

            // Keeps rows for this employee still flagged Pendiente = 1, excluding ConceptoFijoId
            // -5; PerAntNom must be blank (NULL, empty or spaces) or equal @PeriodoId, and
            // FechaPago must be NULL or within @Desde..@Hasta inclusive. Rows come back in Id
            // order, which becomes the order of the returned list.
            var sql = @"
SELECT f.Concepto, f.Importe, f.Gravado, f.Pendiente, f.FechaPago, f.ConceptoFijoId, f.PerAntNom, ct.Nombre AS NombreConceptoFijo
FROM dbo.PreNominaConceptoFijos f
LEFT JOIN dbo.Catalogo_ConceptoFijo ct ON ct.Id = f.ConceptoFijoId
WHERE f.Empleado = @Empleado
  AND ISNULL(f.Pendiente,0) = 1
  AND f.ConceptoFijoId <> -5
  AND (NULLIF(LTRIM(RTRIM(ISNULL(f.PerAntNom,''))),'') IS NULL
       OR NULLIF(LTRIM(RTRIM(ISNULL(f.PerAntNom,''))),'') = @PeriodoId)
    AND (
        f.FechaPago IS NULL
        OR (
            (NULLIF(LTRIM(RTRIM(ISNULL(f.PerAntNom,''))),'') IS NULL
             OR NULLIF(LTRIM(RTRIM(ISNULL(f.PerAntNom,''))),'') = @PeriodoId)
            AND f.FechaPago >= @Desde
            AND f.FechaPago <= @Hasta
        )
    )
ORDER BY f.Id;";

            // A null periodoId is sent as an empty string; because NULLIF turns a blank PerAntNom
            // into NULL, an empty @PeriodoId never equals it, so in that case only rows with a
            // blank PerAntNom pass.
            var rows = conn.Query(sql, new
            {
                Empleado = empleadoId,
                PeriodoId = periodoId ?? "",
                Desde = sugirePeriodoPreNomina.FechaDesde,
                Hasta = sugirePeriodoPreNomina.FechaHasta
            }).ToList();

            foreach (var r in rows)
            {
                int conceptoFijoId = Convert.ToInt32(r.ConceptoFijoId);
                int concepto = Convert.ToInt32(r.Concepto);

                int perTipDestino;

                // Order matters: -2 is tested first so the subsidy row is never reclassified by
                // EsCatalogoDeduccion, and -1 becomes VACACIONES only when perTipo is 15;
                // everything else is a deduction if the catalog says so, otherwise a perception.
                if (conceptoFijoId == -2)
                {
                    perTipDestino = MotorPrenominaConstantes.SUBSIDIO;
                }
                else if (perTipo == 15 && conceptoFijoId == -1)
                {
                    perTipDestino = MotorPrenominaConstantes.VACACIONES;
                }
                else if (EsCatalogoDeduccion(conceptoFijoId))
                {
                    perTipDestino = MotorPrenominaConstantes.DEDUCCION;
                }
                else
                {
                    perTipDestino = MotorPrenominaConstantes.PERCEPCION;
                }

                // Name fallback chain: the catalog name from the LEFT JOIN, then
                // ObtenerNombreConceptoSafe(concepto), then a fixed label for ids -2, -3 and -5
                // when the name is still blank or has the generic "Concepto ..." form; with no
                // catalog row and a safe name "Concepto 40", id -3 gives DEVOLUCIÓN RETARDOS while
                // id 7 keeps "Concepto 40".
                string nombre = "";
                if (r.NombreConceptoFijo is not null)
                    nombre = Convert.ToString(r.NombreConceptoFijo) ?? "";

                if (string.IsNullOrWhiteSpace(nombre))
                    nombre = ObtenerNombreConceptoSafe(concepto);

                if (string.IsNullOrWhiteSpace(nombre) ||
                    nombre.StartsWith("Concepto ", StringComparison.OrdinalIgnoreCase))
                {
                    nombre = conceptoFijoId switch
                    {
                        -2 => "SUBSIDIO AL EMPLEO",
                        -3 => "DEVOLUCIÓN RETARDOS",
                        -5 => "AGUINALDO",
                        _ => nombre
                    };
                }

                // Each row becomes one engine item with Exento always 0, Gravado feeding
                // ImporteGravado and Importe feeding Monto; SpecifyKind relabels ejecutadoEn as
                // Local without shifting its clock value.
                resultado.Add(new ItemNomina
                {
                    PrenominaId = prelectoraId,
                    EmpleadoId = empleadoId,
                    PerTipo = perTipDestino,
                    PerConc = concepto,
                    ImporteGravado = ObtenerDecimal(r, "Gravado"),
                    Exento = 0m,
                    Monto = ObtenerDecimal(r, "Importe"),
                    FechaRegistro = DateTime.SpecifyKind(ejecutadoEn, DateTimeKind.Local),
                    Operador = operador,
                    PreNominaReal = operarReal
                });
            }

            return resultado;
        }


        /// Convierte HoraExtr[] (dynamic) -> Entidades/HoraExtra (logica validaciones)
        private static List<HoraExtra> Pe_DeserializaLogicaJson_HExtra(dynamic? hors)
        {
            // A null source gives an empty list; null elements inside it are skipped rather than
            // failing the whole conversion.
            var list = new List<HoraExtra>();
            if (hors is null) return list;

            // hors puede venir como array de objetos dinámicos del Shared.
            // Los mapeamos con reflexión para no acoplar compile-time.
            foreach (var h in hors)
            {
                if (h is null) continue;

                // Missing fields take defaults (Tipo 0, TipoPago "Efectivo", each hours value 0,
                // Fecha DateTime.MinValue); a present but non-numeric value makes Convert throw,
                // and nothing here catches it, so the exception reaches the caller.
                var he = new HoraExtra
                {
                    Fecha = ObtenerFechaOUnspecified(h, "Fecha"),
                    Tipo = Convert.ToInt32(ObtenerA(h, "Tipo") ?? 0),
                    TipoPago = ObtenerA(h, "TipoPago")?.ToString() ?? "Efectivo",
                    HrsAut = Convert.ToDecimal(ObtenerA(h, "HrsAut") ?? 0m),
                    HrsSol = Convert.ToDecimal(ObtenerA(h, "HrsSol") ?? 0m),
                    HrsHechas = Convert.ToDecimal(ObtenerA(h, "HrsHechas") ?? 0m),
                };

                list.Add(he);
            }

            return list;
        }

        /// <summary>
        /// Exports only when at least one row has a FechaRegistro outside
        /// SqlDateTime.MinValue..MaxValue, the range SQL Server's datetime type can hold; a single
        /// row carrying DateTime.MinValue is enough to trigger the export, and a comparison that
        /// throws also counts as out of range.
        /// </summary>
        private void ExportarRenglonesADebugSeguro(List<ItemNomina> renglones)
        {
            // No exportar si no hay renglones
            if (renglones is null || renglones.Count == 0)
                return;

            // Detectar si alguna FechaRegistro viene fuera de rango/negativa
            bool hayFechaFalsa = renglones.Any(r =>
            {
                try
                {
                    var fr = r.FechaRegistro;
                    if (fr < System.Data.SqlTypes.SqlDateTime.MinValue.Value) return true;
                    if (fr > System.Data.SqlTypes.SqlDateTime.MaxValue.Value) return true;
                    return false;
                }
                catch
                {
                    return true;
                }
            });

            if (hayFechaFalsa)
            {
                ExportarRenglonesADebug(renglones);
            }
        }
        #endregion
        #region DIVERSOS
        /// <summary>
        /// A string is parsed by DateTime.TryParse under the current culture; text with a UTC
        /// designator such as a trailing Z is first converted to server local time, and the rebuild
        /// below then drops that Local kind together with any sub-millisecond ticks.
        /// </summary>
        private static DateTime ObtenerFechaOUnspecified(dynamic h, string campo)
        {
            // Obtiene la fecha como DateTime sin alterar su kind (Unspecified preserva el valor)
            // Si es inválida o no existe, retorna DateTime.MinValue con Unspecified
            try
            {
                DateTime fecha;

                var valor = ObtenerA(h, campo);
                
                if (valor is DateTime dt)
                {
                    fecha = dt;
                }
                else
                {
                    // Si no es DateTime, intentar parsear como string
                    var fechaStr = Convert.ToString(valor) ?? "";
                    if (!DateTime.TryParse(fechaStr, out fecha))
                    {
                        return DateTime.MinValue;
                    }
                }

                // Crear DateTime con Kind.Unspecified para preservar el valor original
                return new DateTime(fecha.Year, fecha.Month, fecha.Day, fecha.Hour, fecha.Minute, fecha.Second, fecha.Millisecond, DateTimeKind.Unspecified);
            }
            catch
            {
                return DateTime.MinValue;
            }
        }
        #endregion
        #region VACACIONES
        /// <summary>
        /// Acts only on real runs: each receipt whose ErrorNombre is exactly
        /// PRENOM_VACACIONES_INSUFICIENTES (case-sensitive) with a positive EmpleadoId gets one
        /// VaOhGuardarPendiente call, a null ErrorSolicitado being sent as 0; two such receipts for
        /// one employee mean two calls.
        /// </summary>
        private void VaOsAvisarInsuficientes(List<EmpleadoRecibo> recibos, bool operarReal, string operador, string periodoId)
        {
            if (!operarReal) return;
            if (recibos is null || recibos.Count == 0) return;

            foreach (var r in recibos)
            {
                if (r is null) continue;
                if ((r.ErrorNombre ?? "") != "PRENOM_VACACIONES_INSUFICIENTES") continue;
                if (r.EmpleadoId <= 0) continue;

                var solicitados = Convert.ToDouble(r.ErrorSolicitado ?? 0m);
                VaOhGuardarPendiente(r.EmpleadoId, solicitados, operador, periodoId);
            }
        }

        #endregion
        #region TELEGRAM
        /// <summary>
        /// Sends an HTML message through ServicioTelegram only for real runs of a positive entity
        /// when a request context exists and RutaPermitida accepts it; everything sits inside a
        /// catch-all, so callers can discard the returned task without an unobserved failure.
        /// </summary>
        private async Task TgNotificarPreNominaAsync(
    int entidadId,
    string? periodoId,
    string? tipoPeriodo,
    DateTime? desde,
    DateTime? hasta,
    bool operarReal)
        {
            try
            {
                if (entidadId <= 0) return;

                if (!operarReal) return;

                var req = HttpRequestServicio.PedirHttpRequest();
                if (req is null) return;

                if (!req.RutaPermitida(HttpRequestServicio.PreNomina, 1)) return;

                var tz = ObtenerTDZ_Empresa(entidadId);
                // The Fecha line uses the time from ObtenerAhoraLocal for the zone that
                // ObtenerTDZ_Empresa returns for this entity.
                var nowLocal = MotorPrenomina.ObtenerAhoraLocal(tz);

                var nombrePeriodo = periodoId ?? "";
                var tip = (tipoPeriodo ?? "").Trim();
                // The period id is preferred as subtitle, then the trimmed period type; with both
                // blank the Periodo line is left out.
                var subTitulo = !string.IsNullOrWhiteSpace(nombrePeriodo) ? nombrePeriodo : tip;

                // Only the operator name is HTML-encoded for the HTML parse mode; the Rango line
                // appears only when both dates are present.
                var body =
                    "<b>✅ PreNómina ejecutada</b>\n" +
                    $"EntidadId: <b>{entidadId}</b>\n" +
                    (string.IsNullOrWhiteSpace(subTitulo) ? "" : $"Periodo: <b>{subTitulo}</b>\n") +
                    (desde.HasValue && hasta.HasValue ? $"Rango: <b>{desde:yyyy-MM-dd} → {hasta:yyyy-MM-dd}</b>\n" : "") +
                    $"Operador: <b>{HtmlEncoder.Default.Encode(req.Operador)}</b>\n" +
                    $"Fecha: <b>{nowLocal:yyyy-MM-dd HH:mm}</b>\n" +
                    "Modo: <b>REAL</b>";

                await ServicioTelegram.SendHtmlEntidadAsync(
                    HttpRequestServicio.PreNomina,
                    entidadId,
                    body,
                    parseMode: "HTML");
            }
            catch
            {
                // best-effort
            }
        }

        #endregion
        #endregion
        /// <summary>
        /// Size of the fallback look-back window: start = today minus 249 days, so the window
        /// counts 250 days including today.
        /// </summary>
        private const int DIF_DIAS_MAX_POR_EMPLEADO = 250;
        private const decimal DIF_FACTOR_SAT = 1.45m;
        private decimal _empleadoSdi = 0m;
        /// <summary>
        /// Every query in this part opens its own connection through this context; the constructor
        /// rejects null, so the field is never null afterwards.
        /// </summary>
        private readonly NominaDbContext _ctx;
        public MotorPrenomina(NominaDbContext ctx)
        {
            _ctx = ctx ?? throw new ArgumentNullException(nameof(ctx));
        }

        /// <summary>
        /// Screen payload for one run; Ejecutar's finally block adds a line to Resumen, so Resumen
        /// has to be a mutable list.
        /// </summary>
        public sealed record PrenominaUiResult(
        List<RenglonResumen> Resumen,
        List<FaltaUi> Faltas,
        List<VacacionUi> Vacaciones,
        List<FaUi> Fa
    );

        /// <summary>
        /// Runs one pre-payroll pass and returns the result of the Ejecutar1Intento call that
        /// handled it. Order: suggest period, insert approval rows, clock check,
        /// EnsureCalendarioValido, then a simulated or real attempt; the finally block rebuilds the
        /// screen summary whether the attempt succeeded or threw.
        /// </summary>
        public int Ejecutar(
        int entidadId,
        string? periodoId,
        string? tipoPeriodo,
        DateTime? desde,
        DateTime? hasta,
        string operador,
        bool operarReal,
        int prelectoraId,
        ImssWsCredenciales? imssCredenciales = null,
        bool imssSoloAcuseUnavailable = false,
        Action<decimal>? progressCb = null)
        {
            // Only the entity id is validated up front; a non-positive one throws before the
            // period or any database write is touched.
            if (entidadId <= 0) throw new ArgumentException("entidadId inválido.", nameof(entidadId));

            var periodoFinal = _ctx.Pers_PeriodoNominaAsignarAuto();

            // The period is recomputed from the FechaBase and TipoPeriodo already held in the
            // sugirePeriodoPreNomina field, and the result is written back into that same object
            // so each later step reads one range.
            var reqPeriodo = new PreNominaSugerirCalendarioRequest
            {
                FechaBase = sugirePeriodoPreNomina.FechaBase,
                TipoPeriodo = sugirePeriodoPreNomina.TipoPeriodo
            };

            var r = Pe_SugerirCalendario(reqPeriodo);

            sugirePeriodoPreNomina.PeriodoId = r.PeriodoId;
            sugirePeriodoPreNomina.FechaDesde = r.FechaDesde;
            sugirePeriodoPreNomina.FechaHasta = r.FechaHasta;
            sugirePeriodoPreNomina.FechaPago = r.FechaPago;


            // Taken before any database work; it is stored as FechaSolicitud in UTC and is the
            // reference time for the clock check inside the try.
            var preBD = DateTime.UtcNow;

            // @EntidadId for the insert comes only from a request whose route starts with
            // /Nomina/PreNomina and carries a positive EntidadId; every other caller inserts with
            // NULL.
            int? _entidad = null;

            var req = HttpRequestServicio.PedirHttpRequest();
            if (req is not null && (req.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
            {
                if (req.EntidadId is > 0) _entidad = req.EntidadId.Value;
            }

            // For each distinct employee of the entity with an entry or exit check-in flagged as shifted,
            // inserts one approval request for the suggested period with zero counts and amounts
            // and Estatus 0, unless a request with the same entity, employee, start and end
            // already exists.
            const string sx = @"
INSERT INTO [dbo].[Ap_SolicitudAutorizacionRetardos]
( [EntidadId]
, [EmpleadoId]
, [PeriodoPagoInicio]
, [PeriodoPagoFin]
, [CantidadRetardos]
, [DescuentoMinutos]
, [DescuentoImporte]
, [FechaSolicitud]
, [OperadorSolicita]
, [Estatus] )
SELECT DISTINCT
    @EntidadId,
    c.Empleado,
    @PeriodoIni,
    @PeriodoFin,
    0,
    0,
    0,
    @FechaSolicitud,
    @Operador,
    0
FROM [dbo].[RemD_Checadas] c
WHERE (
    c.Entrada_EsDesfasada = 1
    OR c.Salida_EsDesfasada = 1
)
AND c.Empleado IN (SELECT EmpleadoId FROM dbo.RemD_Empleados WHERE EntidadId = @EntidadEmpleados)
AND NOT EXISTS (
    SELECT 1
    FROM [dbo].[Ap_SolicitudAutorizacionRetardos] p
    WHERE (p.[EntidadId] = @EntidadId OR (p.[EntidadId] IS NULL AND @EntidadId IS NULL))
      AND p.[EmpleadoId]   = c.Empleado
      AND p.[PeriodoPagoInicio] = @PeriodoIni
      AND p.[PeriodoPagoFin]    = @PeriodoFin
)
;
";

            // The insert runs before the try, so if it throws, neither the attempt nor the
            // finally-built summary happens; once it succeeds, its rows stay even if the run fails
            // later.
            using (var connSx = _ctx.CrearConexion())
            {
                connSx.Execute(sx, new
                {
                    EntidadId       = _entidad,
                    EntidadEmpleados = entidadId,
                    PeriodoIni      = sugirePeriodoPreNomina.FechaDesde, 
                    PeriodoFin      = sugirePeriodoPreNomina.FechaHasta,
                    FechaSolicitud  = preBD,    // UTC
                    Operador        = operador
                });
            }

            // Assigned only inside the finally block below.
            PrenominaUiResult ui = default!;
            var tediBd = TimeSpan.Zero;
            try
            {
                // tediBd keeps this offset for the summary line; if PedirTediCentro throws, the
                // summary shows TimeSpan.Zero.
                tediBd = HoraServidorSimple.PedirTediCentro();
                // The start timestamp is moved by that offset and the run stops if it lands after
                // the current UTC time: a zero or negative offset always passes, a positive one
                // fails once it exceeds the time elapsed since preBD; the finally block still runs
                // before the exception leaves.
                var equivalenteUTC = preBD.Add(tediBd);            
                if(equivalenteUTC> DateTime.UtcNow)
                {
                    throw new ApplicationException("La fecha y hora del servidor es inferior a la configurada para el cliente, favor de verificar que la fecha y hora del equipo en donde se encuentra instalado el servicio sea correcta.");
                }
               
                // Replaces the shared period with what EnsureCalendarioValido returns, so every
                // attempt below uses those dates.
                sugirePeriodoPreNomina = EnsureCalendarioValido(sugirePeriodoPreNomina, entidadId, operarReal);

         
                // Simulation branch: the attempt runs with operarReal false and the notification
                // task is discarded; TgNotificarPreNominaAsync catches its own errors, so
                // discarding it cannot surface an exception.
                if (!operarReal)
                {
                    var pr = req ?? HttpRequestServicio.PedirHttpRequest();
                    if (pr is not null && (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
                        BMSG = "Simulación completada.";

                    var simulacion = Ejecutar1Intento(entidadId, sugirePeriodoPreNomina.PeriodoId, sugirePeriodoPreNomina.TipoPeriodo, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta, sugirePeriodoPreNomina.FechaPago, operador, false, prelectoraId, imssCredenciales, imssSoloAcuseUnavailable, progressCb);

                    _ = TgNotificarPreNominaAsync(entidadId, sugirePeriodoPreNomina.PeriodoId, sugirePeriodoPreNomina.TipoPeriodo, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta, false);
                    return simulacion;
                }

                // Real runs from the pre-payroll page take the next branch and all other real runs
                // fall through to the last attempt; both make the same real Ejecutar1Intento call
                // and differ only in the BMSG text.
                var autoReintentarNoCalendario = false;
                {
                    var pr = req ?? HttpRequestServicio.PedirHttpRequest();
                    if (pr is not null && (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
                        autoReintentarNoCalendario = true;
                }

                if (autoReintentarNoCalendario)
                {
                    var pr = req ?? HttpRequestServicio.PedirHttpRequest();
                    if (pr is not null && (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
                        BMSG = "Operando Prenomina";

                    var real = Ejecutar1Intento(entidadId, sugirePeriodoPreNomina.PeriodoId, sugirePeriodoPreNomina.TipoPeriodo, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta, sugirePeriodoPreNomina.FechaPago, operador, true, prelectoraId, imssCredenciales, imssSoloAcuseUnavailable, progressCb);

                    _ = TgNotificarPreNominaAsync(entidadId, sugirePeriodoPreNomina.PeriodoId, sugirePeriodoPreNomina.TipoPeriodo, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta, false);

                    return real;
                }

                {
                    var pr = req;
                    if (pr is not null && (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
                        BMSG = "Zona Prenomina";
                }

                return Ejecutar1Intento(entidadId, sugirePeriodoPreNomina.PeriodoId, sugirePeriodoPreNomina.TipoPeriodo, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta, sugirePeriodoPreNomina.FechaPago, operador, true, prelectoraId, imssCredenciales, imssSoloAcuseUnavailable, progressCb);
            }

            finally
            {
                // The summary is fetched by prelectoraId with the entity taken from the shared
                // period object, not from the entidadId argument; any failure yields four empty
                // lists, so the Resumen.Add below never meets null.
                var entidadIdTail = sugirePeriodoPreNomina.EntidadId;

                try
                {
                    ui = new PrenominaConsultasRepository(_ctx).ObtenerPrenominaUi(
                        prelectoraId,
                        entidadIdTail
                    );
                }
                catch
                {
                    ui = new PrenominaUiResult(
                        new List<RenglonResumen>(),
                        new List<FaltaUi>(),
                        new List<VacacionUi>(),
                        new List<FaUi>()
                    );
                }
                finally {


                    // Runs on every path, including after an exception. The overload chosen
                    // depends on the static type of FechaDesde and FechaHasta: DateTime binds to
                    // the private query-based ObtenerDiferenciaHorariaEnHoras, DateTime? to the
                    // public header-based one; an exception thrown here replaces any exception
                    // already leaving the try.
                    var tediAws = ObtenerDiferenciaHorariaEnHoras(entidadId, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta);
                    var tediDBase = HoraServidorSimple.PedirTediCentro();
                    // ajuste is the gap between the two offsets, printed in seconds with two
                    // decimals, so 300 s against 0 s prints 300.00; the BDSide figure in the text
                    // is tediBd from the start of the run.
                    var ajuste = tediAws - tediDBase;
                    var periodonomina = $"Periodo preninomina {sugirePeriodoPreNomina.FechaDesde:yyyy-MM-dd} al {sugirePeriodoPreNomina.FechaHasta:yyyy-MM-dd}. Tiempo de ejecución BDSide {tediBd.TotalSeconds:F2} segundos Tiempo de ejecución AWS {tediAws.TotalSeconds:F2} segundos, Ajuste {ajuste.TotalSeconds:F2} segundos.";
                    ui.Resumen.Add(new RenglonResumen
                    {
                        clave = "TBD",
                        concepto = periodonomina
                    });
                }
            }
        }




        /// <summary>
        /// Intenta gestionar checadas desfasadas (DifV2Sex) solo si existe EntidadId y el ActivoChecador está activo.
        /// No detiene la prenómina si algo falla.
        /// </summary>
        private void GestionarDifV2SexPorEntidadSiAplica(int entidadId, string operador, DateTime? desde, DateTime? hasta)
        {
            // The whole body is wrapped so any failure only writes a Debug line and the
            // pre-payroll run carries on.
            try
            {
                // Skips non-positive entities and the exact operator name "testigo"
                // (case-sensitive).
                if (entidadId <= 0 || operador == "testigo")
                    return;

                // Verificar si la entidad tiene checador activo
                int activoChecador = 0;
                // A failed read of ActivoChecador leaves 0, which counts as checker off and ends
                // the method.
                try
                {
                    using (var conn = _ctx.CrearConexion())
                    {
                        var activo = conn.QueryFirstOrDefault<int?>(
                            "SELECT TOP 1 ISNULL(ActivoChecador, 0) FROM adEmpresas WHERE EntidadId = @EntidadId",
                            new { EntidadId = entidadId });
                        activoChecador = activo ?? 0;
                    }
                }
                catch { }

                if (activoChecador == 0)
                    return;

                try
                {
                    DateTime fechaInicio;
                    DateTime fechaFin;

                    // Si vienen los parámetros de período, usarlos
                    if (desde.HasValue && hasta.HasValue)
                    {
                        fechaInicio = desde.Value.Date;
                        fechaFin = hasta.Value.Date;
                    }
                    else
                    {
                        // Calcular período de DIF_DIAS_MAX_POR_EMPLEADO días hasta hoy
                        // Solo si no hay parámetros de período
                        var ahora = DateTime.Now;
                        var hoy = ahora.Date;
                        fechaInicio = hoy.AddDays(-(DIF_DIAS_MAX_POR_EMPLEADO - 1));
                        fechaFin = hoy;
                    }

                    // Obtener días ya gestionados en el período como SET de día (normalizados)
                    var diasYaGestionados = new HashSet<DateTime>();
                    // Handled days are the distinct Fecha values, cut to the day, of debug rows
                    // registered inside the window whose DifAut equals their own DifV2Sex column;
                    // style 23 reads yyyy-MM-dd text and also strips the time from real datetime
                    // values.
                    using (var conn = _ctx.CrearConexion())
                    {
                        // Nota: Fecha puede estar almacenada como texto "yyyy-MM-dd" en el checador,
                        // por eso usamos CONVERT(datetime, ..., 23) en vez de CONVERT(date, ...).
                        var diasExistentes = conn.Query<DateTime>(
                            @"SELECT DISTINCT 
                               CONVERT(datetime, CONVERT(varchar(10), Fecha, 23), 23) AS Fecha
                              FROM Ap_PreRegistroChecadasQuincenalesDebug
                              WHERE FechaRegistro >= @Inicio AND FechaRegistro <= @Fin
                              AND DifAut = DifV2Sex",
                            new { Inicio = fechaInicio, Fin = fechaFin }).ToList();

                        foreach (var d in diasExistentes)
                            diasYaGestionados.Add(d.Date);
                    }

                    // Rango total a revisar
                    var totalDiasRango = (int)Math.Max(0, (fechaFin.Date - fechaInicio.Date).TotalDays) + 1;
                    var faltantes = new List<DateTime>();
                    for (int i = 0; i < totalDiasRango; i++)
                    {
                        var d = fechaInicio.Date.AddDays(i);
                        if (!diasYaGestionados.Contains(d.Date))
                            faltantes.Add(d.Date);
                    }

                    // Si no faltan días, no vuelve a traer nada del checador
                    if (faltantes.Count == 0)
                        return;

                    // Plans the sub-range faltanInicio..faltanFin used by the breakdown step at
                    // the end, limited through capTotal: 7 and given the handled-day set.
                    var (faltanInicio, faltanFin) = Img_GenerarRangoPlaneadoRellenaFaltantes(
                        entidadId,
                        fechaInicio,
                        fechaFin,
                        diasGestionados: diasYaGestionados,
                        capTotal: 7);

                    // Query modificado para filtrar por período y días faltantes
                    // Se filtra la lista recibida (GestionarDifV2Sex) y solo procesamos estos check faltantes

                    DifV2SexNotificacion? notif = null;

                    {
                        // Before generation, page requests with a positive EntidadId get a BMSG
                        // text with the shared period and both offsets; here BDSide shows the
                        // fresh PedirTediCentro value.
                        var pr = HttpRequestServicio.PedirHttpRequest();
                        if (pr is not null &&
                        (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase) &&
                        pr.EntidadId is > 0)
                        {
                            var tediAws1 = ObtenerDiferenciaHorariaEnHoras(entidadId, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta);
                            var tediDBase1 = HoraServidorSimple.PedirTediCentro();
                            var ajuste1 = tediAws1 - tediDBase1;
                            var periodonomina1 = $"Periodo preninomina {sugirePeriodoPreNomina.FechaDesde:yyyy-MM-dd} al {sugirePeriodoPreNomina.FechaHasta:yyyy-MM-dd}. Tiempo de ejecución BDSide {tediDBase1.TotalSeconds:F2} segundos Tiempo de ejecución AWS {tediAws1.TotalSeconds:F2} segundos, Ajuste {ajuste1.TotalSeconds:F2} segundos.";
                            BMSG = periodonomina1;
                        }
                    }

                    int resultados;
                    try
                    {
                        // Generates registrations for the missing days only, with the same
                        // capTotal of 7 and the handled-day set.
                        resultados = BM_GenerarRegistrosFaltantes(
                        entidadId,
                        faltantes,
                        diasGestionados: diasYaGestionados,
                        capTotal: 7,
                        notifDifV2Sex: out notif);
                    }
                    finally { }
                    {
                        // After generation, page requests overwrite BMSG with a completion message
                        // naming the window and timing text, then add check-in minute breakdowns
                        // to the request for faltanInicio..faltanFin.
                        var pr = HttpRequestServicio.PedirHttpRequest();
                        if (pr is not null &&
                        (pr.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase) &&
                        pr.EntidadId is > 0)
                        {
                            var tediAws2 = ObtenerDiferenciaHorariaEnHoras(entidadId, sugirePeriodoPreNomina.FechaDesde, sugirePeriodoPreNomina.FechaHasta);
                            var tediDBase2 = HoraServidorSimple.PedirTediCentro();
                            var ajuste2 = tediAws2 - tediDBase2;

                            var periodonomina2 = $"Periodo preninomina {sugirePeriodoPreNomina.FechaDesde:yyyy-MM-dd} al {sugirePeriodoPreNomina.FechaHasta:yyyy-MM-dd}. Tiempo de ejecución BDSide {tediDBase2.TotalSeconds:F2} segundos Tiempo de ejecución AWS {tediAws2.TotalSeconds:F2} segundos, Ajuste {ajuste2.TotalSeconds:F2} segundos.";
                            BMSG = periodonomina2;

                            BMSG = $"GESTIÓN DE RETARDOS EJECUTADA Entidad {entidadId} en el rango {fechaInicio:yyyy-MM-dd} al {fechaFin:yyyy-MM-dd}, Motivp {periodonomina2}";
                            var reqSiReal = HttpRequestServicio.PedirHttpRequest();
                            if (reqSiReal is not null && (reqSiReal.Ruta ?? "").StartsWith("/Nomina/PreNomina", StringComparison.OrdinalIgnoreCase))
                                Ades_AgregarDesglosesChecadoMinutosASolicitud(entidadId, faltanInicio, faltanFin);

                        }
                    }
                }
                catch (Exception exInner)
                {
                    // Log silencioso (no detener prenómina)
                    System.Diagnostics.Debug.WriteLine($"Error en GestionarDifV2SexPorEntidadSiAplica: {exInner.Message}");
                }
            }
            catch (Exception ex)
            {
                // Captura general (no detener prenómina)
                System.Diagnostics.Debug.WriteLine($"Error crítico en GestionarDifV2SexPorEntidadSiAplica: {ex.Message}");
            }
        }

        /// <summary>
        /// Same window rule as the inline code in GestionarDifV2SexPorEntidadSiAplica: given bounds
        /// are cut to dates, otherwise the 250 days ending on today's server date.
        /// </summary>
        private void ChecadasDesfasadas_CalcularPeriodo(int entidadId, DateTime? desde, DateTime? hasta, out DateTime inicio, out DateTime fin)
        {
            if (desde.HasValue && hasta.HasValue)
            {
                inicio = desde.Value.Date;
                fin = hasta.Value.Date;
                return;
            }

            var hoy = DateTime.Now.Date;
            inicio = hoy.AddDays(-(DIF_DIAS_MAX_POR_EMPLEADO - 1));
            fin = hoy;
        }



        /// <summary>
        /// Returns the handled days in [inicio, fin]; DifAut is matched against the DifV2Sex
        /// constant passed as a parameter, and rows whose Fecha text TRY_CONVERT cannot read as a
        /// date yield NULL and fail both date filters.
        /// </summary>
        private HashSet<DateTime> ChecadasDesfasadas_ObtenerYaGestionadas(DateTime inicio, DateTime fin)
        {
            var set = new HashSet<DateTime>();

            // Nota: Fecha puede estar almacenada como texto "yyyy-MM-dd" en Ap_PreRegistroChecadasQuincenalesDebug.
            // Por eso comparamos por DATE y devolvemos DATEADD(DAY, DATEDIFF...) para evitar hora 00:00:00.000002.
            const string sql = @"
SELECT DISTINCT DATEADD(DAY, DATEDIFF(DAY, 0, Fecha), 0) AS Fecha
FROM Ap_PreRegistroChecadasQuincenalesDebug
WHERE FechaRegistro >= @Inicio
    AND FechaRegistro <= @Fin
    AND DifAut = @DifAut
    AND TRY_CONVERT(date, Fecha) >= TRY_CONVERT(date, @Inicio)
    AND TRY_CONVERT(date, Fecha) <= TRY_CONVERT(date, @Fin);";

            using (var conn = _ctx.CrearConexion())
            {
                var diasExistentes = conn.Query<DateTime>(sql, new
                {
                    Inicio = inicio,
                    Fin = fin,
                    DifAut = MotorPrenominaConstantes.DifV2Sex
                }).ToList();

                foreach (var d in diasExistentes)
                    set.Add(d.Date);
            }

            return set;
        }



        /// <summary>
        /// Lists in ascending order every day from inicio to fin inclusive that is not in
        /// gestionados; the 1st to the 3rd with only the 2nd handled gives the 1st and the 3rd. An
        /// end before the start yields just the start day when it is unhandled.
        /// </summary>
        private List<DateTime> ChecadasDesfasadas_CalcularFaltantes(DateTime inicio, DateTime fin, HashSet<DateTime> gestionados)
        {
            var faltantes = new List<DateTime>();
            var totalDiasRango = (int)Math.Max(0, (fin.Date - inicio.Date).TotalDays) + 1;

            for (int i = 0; i < totalDiasRango; i++)
            {
                var d = inicio.Date.AddDays(i);
                if (!gestionados.Contains(d.Date))
                    faltantes.Add(d.Date);
            }

            return faltantes;
        }

        /// <summary>
        /// Whatever the delegate does, the tuple returned is always a null notification and an
        /// empty string.
        /// </summary>
        private (DifV2SexNotificacion? notif, string gestionados) GestionarDifV2SexPorPeriodoSiAplica(
        int entidadId,
        string operador,
        DateTime fechaInicioPeriodo,
        DateTime fechaFinPeriodo)
        {
            // Mantengo la firma por compatibilidad, pero ya no se usa para traer "solo faltantes".
            GestionarDifV2SexPorEntidadSiAplica(entidadId, operador, fechaInicioPeriodo, fechaFinPeriodo);
            return (notif: null, gestionados: "");
        }


        #region DetectaPerAntNomina

        #region DetectaPerAntNomina
        /// <summary>
        /// Lee las fechas generales de cobro desde el almacén clave-valor.
        /// </summary>
        private (DateTime? FechaPreNomina, DateTime? FechaPago, string? IdEmpresa)
        SePerAntN_LeerFechasCobro(NominaDbContext ctx, decimal empresa)
        {
            // A non-positive company id returns three nulls without a query. Only pairs where
            // Nombre and Valor both come back as strings are read; names match case-insensitively,
            // the two dates go through ParseIsoDate, IdEmpresa stays text, and for a repeated name
            // the last row wins.
            if (empresa <= 0) return (null, null, null);
            using var conn = ctx.CrearConexion();
            var nvps = conn.Query(@"SELECT Nombre, Valor FROM dbo.NomPreferencias 
                            WHERE EntidadId = @EmpresaId AND Nombre IN (@K1, @K2, @K3, @K4, @K5)",
                new {
                    K1 = SePerAntN.FechaPreNomina,
                    K2 = SePerAntN.FechaCobro,
                    K3 = SePerAntN.IdEmpresa,
                    K4 = SePerAntN.Periodo,
                    K5 = SePerAntN.FechaActualizacionINFONAVIT,
                    EmpresaId = empresa
                });

            DateTime? pre = null, cob = null;
            string? idEmp = null;
            foreach (var nvp in nvps)
            {
                var nombreObj = nvp.Nombre;
                var valorObj  = nvp.Valor;
                if (nombreObj is string nombre && valorObj is string valor)
                {
                    if (string.Equals(nombre, SePerAntN.FechaPreNomina, StringComparison.OrdinalIgnoreCase))
                        pre = ParseIsoDate(valor);
                    else if (string.Equals(nombre, SePerAntN.FechaCobro, StringComparison.OrdinalIgnoreCase))
                        cob = ParseIsoDate(valor);
                    else if (string.Equals(nombre, SePerAntN.IdEmpresa, StringComparison.OrdinalIgnoreCase))
                        idEmp = valor;
                }
            }
            return (pre, cob, idEmp);
        }

        /// <summary>
        /// Detecta el PerAntNom emitido que corresponde (con mayor probabilidad)
        /// al corte que está cobrando esta corrida.
        /// </summary>
        private string? SePerAntN_DetectaPerAntNomInforme(
            NominaDbContext ctx,
            decimal empresa,
            DateTime? desde,
            DateTime? hasta,
            DateTime? fechaCobro)
        {
            // Needs a positive company and both dates, otherwise null; candidates come from the
            // four calculation tables (current and historical, calculated and pre-payroll),
            // limited to rows with a PerAntNom.
            if (empresa <= 0 || !desde.HasValue || !hasta.HasValue) return null;

            var (fechaPreNom, fechaCobroConfig, _) = SePerAntN_LeerFechasCobro(ctx, empresa);

            using var conn = ctx.CrearConexion();
            // Dapper fills the value tuple by column position, so the outer SELECT must keep the
            // order Perantnom, inicio, fin, Anio, Per.
            var rows = conn.Query<(string? Perantnom, DateTime inicio, DateTime fin, int? anio, byte? per)>(@"
            SELECT  Perantnom, inicio, fin, Anio, Per
            FROM (
                SELECT  Perantnom, Inicio, Fin, Anio, Per, UltimaMod FROM dbo.REMU_Calculo WHERE EntidadId = @EmpresaId AND Perantnom IS NOT NULL
                UNION ALL
                SELECT  Perantnom, Inicio, Fin, Anio, Per, UltimaMod FROM dbo.REMU_CalculoHist WHERE EntidadId = @EmpresaId AND Perantnom IS NOT NULL
                UNION ALL
                SELECT  Perantnom, Inicio, Fin, Anio, Per, UltimaMod FROM dbo.REMU_CalculoPrenom WHERE EntidadId = @EmpresaId AND Perantnom IS NOT NULL
                UNION ALL
                SELECT  Perantnom, Inicio, Fin, Anio, Per, UltimaMod FROM dbo.REMU_CalculoPrenomHist WHERE EntidadId = @EmpresaId AND Perantnom IS NOT NULL
            ) x;
        ", new { EmpresaId = empresa }).ToList();

            if (rows is null || rows.Count == 0) return null;

            // Target pay start, by priority: the FechaPreNomina preference, then the FechaCobro
            // preference, then the fechaCobro argument.
            DateTime? cobroEsperado = (fechaPreNom ?? fechaCobroConfig) ?? fechaCobro;

            (string? Perantnom, DateTime inicio, DateTime fin, int? anio, byte? per) Porcobro = default;

            // First pass: a row qualifies when its name is non-blank, does not end with
            // SufijoSalarios, its normalized start equals the target and it covers the whole
            // requested range; the newest Anio, then Per, wins. With target and range from the 1st
            // to the 15th, a row from the 1st to the 15th qualifies, one ending on the 10th does
            // not.
            if (cobroEsperado.HasValue)
            {
                var targetIni = MiscUtiles.normaliza(cobroEsperado.Value);
                Porcobro = rows
                    .Where(x =>
                    {
                        var perantNom = (x.Perantnom ?? "").Trim() ?? "";
                        if (string.IsNullOrWhiteSpace(perantNom)) return false;
                        if (perantNom.EndsWith(SePerAntN.SufijoSalarios, StringComparison.OrdinalIgnoreCase)) return false;

                        var iniCalc = MiscUtiles.normaliza(x.inicio);
                        if (iniCalc != targetIni) return false;

                        var diasEsperados = (int)Math.Max(0, (hasta.Value.Date - desde.Value.Date).TotalDays) + 1;
                        var cubre = (iniCalc <= desde.Value.Date) && (x.fin >= hasta.Value.Date);
                        return cubre;
                    })
                    .OrderByDescending(x => x.anio)
                    .ThenByDescending(x => x.per)
                    .FirstOrDefault();
            }

            // No match leaves the default tuple with a null name and sends control to the overlap
            // pass; a match is returned as stored, without trimming.
            if (Porcobro.Perantnom is not null)
                return Porcobro.Perantnom;
            else
            {
                var ini = MiscUtiles.normaliza(desde.Value.Date);
                var fin = MiscUtiles.normaliza(hasta.Value.Date);

                // Second pass: any non-salary row overlapping the range, ranked by how many of its
                // two endpoints fall on a day inside the range (0, 1 or 2; Intersect counts a
                // one-day row once), then by latest start. For a range from the 1st to the 15th, a
                // row ending on the 1st scores 1 and a row from the 1st to the 15th scores 2 and
                // wins.
                var mejor = rows
                    .Where(x =>
                    {
                        var perantNom = (x.Perantnom ?? "").Trim() ?? "";
                        if (string.IsNullOrWhiteSpace(perantNom)) return false;
                        if (perantNom.EndsWith(SePerAntN.SufijoSalarios, StringComparison.OrdinalIgnoreCase)) return false;

                        var iniCalc = MiscUtiles.normaliza(x.inicio);
                        var finCalc = MiscUtiles.normaliza(x.fin);

                        var solapa = iniCalc <= fin && finCalc >= ini;
                        return solapa;
                    })
                    .OrderByDescending(x => new[] { MiscUtiles.normaliza(x.inicio), MiscUtiles.normaliza(x.fin) }.Intersect(Enumerable.Range(0, (int)Math.Max(0, (fin - ini).TotalDays) + 1).Select(i => ini.AddDays(i))).Count())
                    .ThenByDescending(x => MiscUtiles.normaliza(x.inicio))
                    .FirstOrDefault();

                // No overlapping row gives the default tuple and thus null; otherwise the name
                // comes back trimmed.
                return mejor.Perantnom?.Trim() ;
            }
        }

        #endregion

        #endregion

        #region DetectaVacaciones
        /// <summary>
        /// Detecta un período de VACACIONES (PerAntNom terminado en "-V") para la entidad.
        /// </summary>
        private (string? PerVac, DateTime inicio, DateTime fin) DetectaVacacionesPorPrenomina(
            NominaDbContext ctx,
            decimal entidadId,
            DateTime? prenDesde,
            DateTime? prenHasta)
        {
            // A non-positive entity or a missing bound returns an empty tuple with default dates
            // before any query.
            if (entidadId <= 0 || !prenDesde.HasValue || !prenHasta.HasValue)
                return (null, default, default);

            var desde = prenDesde.Value.Date;
            var hasta = prenHasta.Value.Date;
            // Only the two calculation tables are read here; EntidadId fills the Id slot because
            // tuples map by position.
            using var conn = ctx.CrearConexion();
            // Buscamos en las tablas de cálculo (Vac/Blackout viven aquí)
            var rows = conn.Query<(decimal Id, string? Perantnom, DateTime inicio, DateTime fin)>(@"
    SELECT EntidadId,  Perantnom, Inicio, Fin
    FROM dbo.REMU_Calculo 
    WHERE Perantnom IS NOT NULL
    AND EntidadId = @EntidadId
    UNION ALL
    SELECT EntidadId, Perantnom, Inicio, Fin
    FROM dbo.REMU_CalculoHist 
    WHERE Perantnom IS NOT NULL
    AND  EntidadId = @EntidadId;
", new { EntidadId = entidadId }).ToList();
            if (rows is null || rows.Count == 0)
                return (null, default, default);



            var vac = rows
                .Where(x =>
                {
                    var pa = (x.Perantnom ?? "").Trim();
                    if (string.IsNullOrWhiteSpace(pa)) return false;
                    if (!pa.EndsWith("-V", StringComparison.OrdinalIgnoreCase)) return false;
                    return false;
                })
                .OrderByDescending(x => x.fin)
                .ThenByDescending(x => x.inicio)
                .FirstOrDefault();

            // With no row chosen the default tuple has a null name, so callers get (null, default,
            // default) and must test PerVac before using the dates.
            if (string.IsNullOrWhiteSpace(vac.Perantnom))
                return (null, default, default);

            return (vac.Perantnom.Trim(), vac.inicio, vac.fin);

        }
        /// <summary>
        /// Clock helpers driven by request headers: X-TZ-Offset-Minutes parsed as whole minutes, or
        /// X-TZ as a zone id. Each member reads the current request on every access, and without a
        /// usable header each falls back to server UTC or server local time.
        /// </summary>
        public static class HoraServidorSimple
        {
            /// <summary>
            /// Obtiene la fecha y hora actual del servidor IIS del cliente, usando el encabezado
            /// que proviene del servicio de la zona horaria del cliente.
            /// Si el encabezado "X-TZ-Offset-Minutes" no está presente, se usa la hora UTC del servidor.
            /// </summary>
            public static DateTime UtcOhora_Centro
            {
                get
                {
                    // Returns UtcNow shifted by the header minutes, so "-360" gives six hours
                    // earlier; the Kind stays Utc even though the value is shifted, and a
                    // non-integer header such as "90.5" is ignored.
                    var context = HttpRequestServicio.PedirHttpRequest();

                    // Si se encuentra el contexto HTTP completo, y contiene el encabezado de offset,
                    // se usa el offset en minutos para ajustar la hora:
                    if (context is not null && context.Cabeceras is not null &&
                        context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                        int.TryParse(offsetStr, out int offsetMinutes))
                    {
                        // Se retorna la fecha/hora actual UTC ajustada con el offset 
                        // provisto por el cliente, preservando minutos y segundos originales.
                        return DateTime.UtcNow.AddMinutes(offsetMinutes);
                    }
                    // En caso contrario, retorna la hora UTC del sistema.
                    return DateTime.UtcNow;
                }
            }
            /// <summary>
            /// Subtracting the UTC zone's base offset, which is zero, leaves the file time as is,
            /// so the result is UtcNow cut to whole milliseconds plus the header minutes.
            /// </summary>
            public static DateTime Centro_Ahora
            {
                get
                {
                    var context = HttpRequestServicio.PedirHttpRequest();

                    // Si se encuentra el contexto HTTP completo, y contiene el encabezado de offset,
                    // se usa el offset en minutos para ajustar la hora:
                    if (context is not null && context.Cabeceras is not null &&
                        context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                        int.TryParse(offsetStr, out int offsetMinutes))
                    {
                        // Se retorna la fecha/hora actual ajustada al offset provisto por el cliente,
                        // preservando minutos y segundos originales.
                        long tiempoUtcMilisegundos = DateTime.UtcNow.ToFileTimeUtc() / 10000;
                        System.TimeZoneInfo zona = System.TimeZoneInfo.FindSystemTimeZoneById("UTC");
                        long tiempoux = zona.BaseUtcOffset.Ticks / 10000;
                        var utc = tiempoUtcMilisegundos - tiempoux;
                        var dat = DateTime.FromFileTimeUtc(utc * 10000).AddMinutes(offsetMinutes);
                        return dat;
                    }
                    // En caso contrario, retorna la hora UTC tal como está en el sistema.
                    return DateTime.UtcNow;
                }
            }
            /// <summary>
            /// Same computation and fallback as UtcOhora_Centro.
            /// </summary>
            public static DateTime AHoraCentro_Ahora
            {
                get
                {
                    var context = HttpRequestServicio.PedirHttpRequest();

                    // Si se encuentra el contexto HTTP completo, y contiene el encabezado de offset,
                    // se usa el offset en minutos para ajustar la hora:
                    if (context is not null && context.Cabeceras is not null &&
                        context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                        int.TryParse(offsetStr, out int offsetMinutes))
                    {
                        // Se retorna la fecha/hora actual UTC ajustada con el offset 
                        // provisto por el cliente, preservando minutos y segundos originales.
                        return DateTime.UtcNow.AddMinutes(offsetMinutes);
                    }
                    // En caso contrario, retorna la hora UTC del sistema.
                    return DateTime.UtcNow;
                }
            }
            /// <summary>
            /// Both branches build the server-local date at midnight with Unspecified kind from
            /// DateTime.Now.
            /// </summary>
            public static DateTime FechaCentro_Ahora
            {
                get
                {
                    var context = HttpRequestServicio.PedirHttpRequest();

                    // Si se encuentra el contexto HTTP completo, y contiene el encabezado de offset,
                    // se usa el offset en minutos para ajustar la hora:
                    if (context is not null && context.Cabeceras is not null &&
                        context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                        int.TryParse(offsetStr, out int offsetMinutes))
                    {
                        // Se retorna la fecha actual sin hora
                        var fechaSinAjuste = DateTime.Now;
                        var fechaSimplificada = new DateTime(fechaSinAjuste.Year, fechaSinAjuste.Month, fechaSinAjuste.Day, 0, 0,0);
                        return fechaSimplificada;
                    }
                    // En caso contrario, retorna la fecha local del sistema.
                    // Simplificada sin hora.
                    var fechaSinAjustePorDefecto = DateTime.Now;
                    var fechaSimplificadaPorDefecto = new DateTime(fechaSinAjustePorDefecto.Year, fechaSinAjustePorDefecto.Month, fechaSinAjustePorDefecto.Day, 0, 0, 0);
                    return fechaSimplificadaPorDefecto;
                }
            }
            /// <summary>
            /// Obtiene la diferencia horaria del centro respecto a UTC.
            /// </summary>
            public static TimeSpan PedirTediCentro()
            {
                // With the header both file times are the current UTC instant (ToFileTimeUtc
                // converts DateTime.Now to UTC first), so the difference reduces to the Central
                // Mexico base offset: -6 h gives -21,600,000 ms, returned as minus 6 hours
                // whatever the header's minute value. Without the header it returns the server's
                // current local offset rounded to whole minutes.
                var context = HttpRequestServicio.PedirHttpRequest();

                // Si se encuentra el contexto HTTP completo, y contiene el encabezado de offset,
                // se usa el offset en minutos para ajustar la hora:
                if (context is not null && context.Cabeceras is not null &&
                    context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                    int.TryParse(offsetStr, out int offsetMinutes))
                {
                    long tiempoUtcMilisegundos = DateTime.UtcNow.ToFileTimeUtc() / 10000;
                    System.TimeZoneInfo zonaUtc = System.TimeZoneInfo.FindSystemTimeZoneById("UTC");

                    long tiempoUtcOffsetMilisegundos = zonaUtc.BaseUtcOffset.Ticks / 10000;

                    long tiempoCentroMilisegundos = DateTime.Now.ToFileTimeUtc() / 10000;
                    System.TimeZoneInfo zonaCentro = System.TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)");
                    long tiempoCentroOffsetMilisegundos = zonaCentro.BaseUtcOffset.Ticks / 10000;


                    var utc = tiempoUtcMilisegundos - tiempoUtcOffsetMilisegundos;

                    var tce = tiempoCentroMilisegundos + tiempoCentroOffsetMilisegundos;

                    var difutce =  tce-utc;

                    // difutce is cast to int before dividing, so the seconds are whole and any
                    // remainder under a second is dropped.
                    return new TimeSpan(0, 0, (int)difutce / 1000);
                }
                var tedi = TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow);
                var tedil = NormalizarOffset(tedi);
                return tedil;
            }
            /// <summary>
            /// Reads the X-TZ header as a zone id, blank meaning "UTC", and returns
            /// ObtenerOffsetActual's offset for it, only when the stored value is a string;
            /// otherwise the server's local offset rounded to minutes.
            /// </summary>
            public static TimeSpan ObtenerDiferenciaHorariaCliente()
            {
                // Obtener la zona horaria del cliente
                var context = HttpRequestServicio.PedirHttpRequest();
                if (context is not null && context.Cabeceras is not null &&
                    context.Cabeceras.TryGetValue("X-TZ", out var tzCliente) &&
                    tzCliente is string xtz)
                {
                    var tz = string.IsNullOrWhiteSpace(xtz) ? "UTC" : xtz.Trim();
                    // Convertir horas actuales UTC y cliente a DateTimeOffset
                    var oy = ObtenerOffsetActual(tz);
                    // Diferencia total
                    var diferencia = oy;

                    return diferencia;
                };
                var tedi = TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow);
                var tedil = NormalizarOffset(tedi);
                return tedil;


            }

            /// <summary>
            /// With the header, server time is UtcNow and client time is UtcNow plus the header
            /// minutes minus the Central Mexico base offset, so the result is header minutes plus 6
            /// hours: "-360" gives zero, "-300" one hour. Without the header it is the local offset
            /// (zero when there is no request) minus TimeServidor.
            /// </summary>
            public static TimeSpan ObtenerDiferenciaHorariaEnHorasFechaActual()
            {
                var context = HttpRequestServicio.PedirHttpRequest();

                // AWS SIEMPRE EN UTC
                var zonaServidor = TimeZoneInfo.FindSystemTimeZoneById("UTC");

                long tiempoServidorMs = DateTime.UtcNow.ToFileTimeUtc() / 10000;
                long offsetServidorMs = zonaServidor.BaseUtcOffset.Ticks / 10000;
                long servidorUtcMs = tiempoServidorMs - offsetServidorMs;

                // ---- Cliente ----
                long clienteUtcMs = 0;
                bool tieneClienteValido = false;

                if (context is not null &&
                    context.Cabeceras is not null &&
                    context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                    int.TryParse(offsetStr, out int offsetMinutes))
                {
                    var ahora = DateTime.UtcNow.AddMinutes(offsetMinutes);
                    tieneClienteValido = true;
                    long tiempoClienteMs = ahora.ToFileTimeUtc() / 10000;
                    var zonaCliente = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)");
                    long offsetClienteMs = zonaCliente.BaseUtcOffset.Ticks / 10000;
                    clienteUtcMs = tiempoClienteMs - offsetClienteMs;
                }

                // ---- TEDI ----
                if (tieneClienteValido)
                {
                    var difMs = clienteUtcMs - servidorUtcMs;
                    return new TimeSpan(difMs * 10000);
                }

                // Si NO existe cliente, usamos aproximación UTC server → Local kernel
                var tediCliente = context is not null ? TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow) : TimeSpan.Zero;
                var tediServidor = TimeServidor!.Value;

                return tediCliente - tediServidor;
            }
            /// <summary>
            /// Works in milliseconds as doubles. With the header the result is the header minutes
            /// in ms minus the Central Mexico base offset in ms, so "-360" gives 0 and "0" gives
            /// 21,600,000; with a request but no header it is minus the local zone's base offset in
            /// ms.
            /// </summary>
            public static double ObtenerTediFechaActual()
            {
                var context = HttpRequestServicio.PedirHttpRequest();

                TimeZoneInfo zona;
                double tiempoUtcMilisegundos;

                // AWS siempre esta en la zona UTC
                zona = System.TimeZoneInfo.FindSystemTimeZoneById("UTC");
                tiempoUtcMilisegundos = DateTime.UtcNow.ToFileTimeUtc() / 10000;

                // offset del servidor
                double offsetServidor = zona.BaseUtcOffset.Ticks / 10000;

                // tiempo del servidor en UTC base
                double servidorUtcMilisegundos = tiempoUtcMilisegundos - offsetServidor;

                // Si existe el comportamiento web del usuario se usa su offset real
                if (context is not null && context.Cabeceras is not null &&
                    context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                    int.TryParse(offsetStr, out int offsetMinutes))
                {
                    var clienteAhora = DateTime.UtcNow.AddMinutes(offsetMinutes);
                    tiempoUtcMilisegundos = clienteAhora.ToFileTimeUtc() / 10000;

                    // Zona del cliente: Centro de México
                    zona = System.TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)");
                }
                else
                {
                    // Si NO existe usuario web, usamos la local real del kernel
                    tiempoUtcMilisegundos = DateTime.UtcNow.ToFileTimeUtc() / 10000;
                    zona = System.TimeZoneInfo.Local;
                }

                // offset del cliente o de la zona
                double offset = zona.BaseUtcOffset.Ticks / 10000;

                // calcula equivalente UTC base del cliente
                double utc = tiempoUtcMilisegundos - offset;

                var tedi = context is not null ? utc - servidorUtcMilisegundos : 0 - TimeServidor!.Value.TotalMinutes;

                return tedi;
            }
        }
        /// <summary>
        /// Public offset for an entity and period that also writes tediAws on the entity's debug
        /// check-in rows through PersistirDifAut; with no dates it covers the 250 days ending on
        /// today's UTC date.
        /// </summary>
        public TimeSpan ObtenerDiferenciaHorariaEnHoras(int entidadId, DateTime? prenDesde = null, DateTime? prenHasta = null)
        {
            var context = HttpRequestServicio.PedirHttpRequest();

            // ---- Servidor (AWS) ----
            var zonaServidor = TimeZoneInfo.FindSystemTimeZoneById("UTC");

            long tiempoServidorMs = DateTime.UtcNow.ToFileTimeUtc() / 10000;
            long offsetServidorMs = zonaServidor.BaseUtcOffset.Ticks / 10000;
            long servidorUtcMs = tiempoServidorMs - offsetServidorMs;

            // ---- Cliente ----
            long clienteUtcMs = 0;
            bool tieneClienteValido = false;

            if (context is not null &&
                context.Cabeceras is not null &&
                context.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out var offsetStr) &&
                int.TryParse(offsetStr, out int offsetMinutes))
            {
                var ahora = DateTime.UtcNow.AddMinutes(offsetMinutes);
                tieneClienteValido = true;
                long tiempoClienteMs = ahora.ToFileTimeUtc() / 10000;
                var zonaCliente = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)");
                long offsetClienteMs = zonaCliente.BaseUtcOffset.Ticks / 10000;
                clienteUtcMs = tiempoClienteMs - offsetClienteMs;
            }

            var fin = prenHasta.HasValue ? prenHasta.Value.Date : DateTime.UtcNow.Date;
            var inicio = prenDesde.HasValue ? prenDesde.Value.Date : fin.AddDays(-(DIF_DIAS_MAX_POR_EMPLEADO - 1));

            TimeSpan dif;
            var tean = ajustaTenzdk();
            // With the header, a first dif of header minutes plus 6 hours is written, then the
            // nested call with DateTime arguments binds to the private query overload and reads
            // back the first nonzero PL; the value returned is the header offset plus that PL,
            // written again over the same rows. Header "-360" with PL 15 minutes gives -5:45.
            if (tieneClienteValido)
            {
                var difMs = clienteUtcMs - servidorUtcMs;
                dif = new TimeSpan(difMs * 10000);
                PersistirDifAut(entidadId, dif, inicio, fin);

                var tean1 = ajustaTenzdk();
                var tediBd = dif;
                var equivalenteAws = tediBd.TotalSeconds;
                var tediAws = ObtenerDiferenciaHorariaEnHoras(entidadId, inicio, fin);

                var ajusted = tean + tediAws;
                dif = TimeSpan.FromSeconds(ajusted.TotalSeconds);
                PersistirDifAut(entidadId, dif, inicio, fin);
                var tean2 = ajustaTenzdk();
                var cicli = (tean2 - tean) / 1000.00;
                return dif;
            }

            // ---- Fallback: NO hay request cliente (consola/system) ----
            // TEDI promedio = local actual - EMPRESA.ZONAHORARIANOMINAS actual
            var tediCliente = context is not null ? TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow) : TimeSpan.Zero;
            var tediServidor = TimeServidor!.Value;
            var fallbackDif = tediCliente - tediServidor;

            dif = fallbackDif;
            PersistirDifAut(entidadId, dif, inicio, fin);

            var equivalenteNominas = TzAutoHorario_PedirTediCentro();

            // For a request with a user id, a value more than 9 away from the cached average is
            // written to adEmpresas.ZonaHorariaNominas and a_diferenciaHorariaTZ is refreshed; any
            // failure here is swallowed and the already persisted dif is still returned.
            if (context is not null)
            {
                try
                {
                    if (context.UsuarioId.HasValue)
                    {
                        var annx = ObtenerTedCache(context.UsuarioId, 0);

                        annx.Append(equivalenteNominas);

                        var avg = annx.Average();
                        if (Math.Abs(equivalenteNominas - avg) > 9 )
                        {
                            using (var conn = _ctx.CrearConexion())
                            {

                                _ = conn.Execute(@"
                                 UPDATE adEmpresas
                                 SET ZonaHorariaNominas = @Val
                                 WHERE EntidadId = @Ent;",
                                new { Val = equivalenteNominas, Ent = entidadId });
                            }


                            a_diferenciaHorariaTZ = TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow);
                        }
                    }    
                }
                catch 
                { }
            }

            return dif;
        }
        /// <summary>
        /// Stores the offset as TotalMinutes (1 h 30 m becomes 90) on debug rows carrying any of
        /// the three DifAut markers, with Fecha between the two dates and an Empleado of this
        /// entity; a non-positive entity writes nothing.
        /// </summary>
        private void PersistirDifAut(int entidadId, TimeSpan tediAws, DateTime prenDesde, DateTime prenHasta)
        {
            if (entidadId <= 0) return;

            var desde = prenDesde.Date;
            var hasta = prenHasta.Date;

            using var conn = _ctx.CrearConexion();
            conn.Execute(@"
UPDATE dbo.Ap_PreRegistroChecadasQuincenalesDebug
SET  tediAws  = @TEDI
WHERE (DifAut = @DifAutPrenom OR DifAut = @DifAutHist OR DifAut = @DifAutBm)
  AND Fecha BETWEEN @Prendesde AND @PrenHasta
  AND Empleado IN (
      SELECT EmpleadoId
      FROM dbo.RemD_Empleados
      WHERE EntidadId = @EntidadId
  );",
                new
                {
                    EntidadId = entidadId,
                    Prendesde = desde,
                    PrenHasta = hasta,
                    TEDI = tediAws.TotalMinutes,
                    DifAutBm = _DifAutBloquear, 
                    DifAutHist = MotorPrenominaConstantes.DifV2Sex,
                    DifAutPrenom = MotorPrenominaConstantes.DifV2Bexh,
                });
        }

        /// <summary>
        /// Parses X-TZ-Offset-Minutes as decimal minutes, so unlike the int-based helpers it
        /// accepts "90.5" as 90 min 30 s; "-360" gives -6 h, and no request or header gives zero.
        /// </summary>
        public static TimeSpan ajustaTenzdk()
        {
            var context0 = HttpRequestServicio.PedirHttpRequest();

            if (context0 is not null && context0.Cabeceras is not null &&
                context0.Cabeceras.TryGetValue("X-TZ-Offset-Minutes", out string? zonaHoraria) &&
      decimal.TryParse(zonaHoraria, out decimal zonaHorariaOffsetMinutos))
            {
                var xkx = TimeSpan.FromMinutes((double)zonaHorariaOffsetMinutos);
                return xkx;
            }

            return TimeSpan.Zero;
        }
        /// <summary>
        /// Read with the null-forgiving operator by the no-header fallbacks.
        /// </summary>
        public static readonly TimeSpan? TimeServidor;
        /// <summary>
        /// Runs once when the type is first used; if FindSystemTimeZoneById fails here, every later
        /// use of MotorPrenomina throws TypeInitializationException.
        /// </summary>
        static MotorPrenomina()
        {
            TimeZoneInfo zonaServidor = System.TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)");
            long tiempoServidorMs = DateTime.Now.ToFileTimeUtc() / 10000;
            long offsetServidorMs = zonaServidor.BaseUtcOffset.Ticks / 10000;
            var intTiempoServidor = (int)tiempoServidorMs - offsetServidorMs;
            TimeServidor = TimeSpan.FromMilliseconds(intTiempoServidor);
        }
        /// <summary>
        /// Rounds to the nearest whole minute with Math.Round's default to-even rule: 330.5 minutes
        /// becomes 330, 331.5 becomes 332.
        /// </summary>
        private static TimeSpan NormalizarOffset(TimeSpan t)
        => TimeSpan.FromMinutes(Math.Round(t.TotalMinutes));

        /// <summary>
        /// Contiene zonas horarias del sistema.
        /// </summary>
        public static readonly ReadOnlyCollection<TimeZoneInfo> a_tozuc;
        /// <summary>
        /// Diferencia horaria con UTC al momento de arranque. Se sigue actualizando.
        /// </summary>
        private static TimeSpan? a_diferenciaHorariaTZ = null;
        /// <summary>
        /// Keeps the clock fields and relabels them Local with no zone conversion; milliseconds and
        /// smaller are dropped.
        /// </summary>
        public static DateTime DBaseToLocal(DateTime prenominaTime)
        {
            return new DateTime(prenominaTime.Year, prenominaTime.Month, prenominaTime.Day,
                            prenominaTime.Hour, prenominaTime.Minute, prenominaTime.Second,
                            DateTimeKind.Local);
        }
        /// <summary>
        /// Reads the first nonzero PL in minutes for the entity's debug rows in the date range with
        /// any of the three DifAut markers, ordered by Empleado then FecPreNomina; PL is tediAws
        /// (NULL as 0) plus DifDurantePre when tediAws is above LimiteDuro or below LimiteNeg. No
        /// such row gives zero; tediAws 10 inside the limits gives 10 minutes.
        /// </summary>
        private TimeSpan ObtenerDiferenciaHorariaEnHoras(int entidadId, DateTime prenDesde, DateTime prenHasta)
        {
            const string sql = @"
DECLARE @sum BIGINT = 0;

;WITH R AS (
    SELECT c.Empleado,
           c.FecPreNomina,
           PL =
                COALESCE(c.tediAws, 0) +
                CASE
                    WHEN c.tediAws > @LimiteDuro THEN @DifDurantePre
                    WHEN c.tediAws < @LimiteNeg  THEN @DifDurantePre
                    ELSE 0
                END
    FROM Ap_PreRegistroChecadasQuincenalesDebug c
    WHERE c.Fecha BETWEEN @Ini AND @Fin
        AND c.DifAut IN (@DifAutPrenom, @DifAutHist, @DifAutBm)
      AND c.Empleado IN (SELECT EmpleadoId FROM dbo.RemD_Empleados WHERE EntidadId = @Ent)
)
SELECT TOP 1 PL = COALESCE(PL,0)
FROM R
WHERE PL <> 0
ORDER BY Empleado, FecPreNomina";

            long pl;
            using (var conn = _ctx.CrearConexion())
            {
                pl = conn.QueryFirstOrDefault<long?>(sql, new
                {
                    Ini = prenDesde.Date,
                    Fin = prenHasta.Date,
                    Ent = entidadId,
                    DifAutHist = MotorPrenominaConstantes.DifV2Sex,
                    DifAutPrenom = MotorPrenominaConstantes.DifV2Bexh,
                    DifAutBm = _DifAutBloquear,
                    LimiteDuro = LimiteDuroMin,
                    LimiteNeg = LimiteNegativo,
                    DifDurantePre = DifDurantePre,
                }) ?? 0;
            }

            // pl es en minutos
            return TimeSpan.FromMinutes(pl);
        }

        /// <summary>
        /// Convierte una cantidad de minutos a un valor decimal de tipo double representando horas y minutos.
        /// Por ejemplo, 90 minutos se convierte en 1.5, que indica 1 hora y 30 minutos.
        /// </summary>
        /// <param name="totalMinutos">Total de minutos a convertir.</param>
        /// <returns>Valor decimal donde la parte entera es horas y la fracción minutos convertidos a horas centesimales.</returns>
        private static decimal ConvertirMinutosADoubleHora(int totalMinutos)
        {
            // Calcula la cantidad de horas completas dividiendo entre 60 y tomando solo la parte entera
            int horas = totalMinutos / 60;

            // Calcula minutos restantes después de quitar las horas completas
            int minutos = totalMinutos % 60;

            // Convierte los minutos a horas centesimales (minutos / 60) y suma a las horas para formar el decimal
            return (decimal)(horas + (minutos / 60.0));
        }

        /// <summary>
        /// Positional record of entry, exit and meal start and end as TimeSpans; equality compares
        /// all four values.
        /// </summary>
        public sealed record HorarioChecadoGdt(TimeSpan Entrada, TimeSpan Salida, TimeSpan ComerDesde, TimeSpan ComerHasta);

        private sealed partial class ContextoFormula : IFormulaContext
        {
            /// <summary>
            /// Public mutable fields with no validation; readers and writers share the same
            /// instance directly.
            /// </summary>
            public decimal ValorPrincipal;
            public decimal ValorSecundario;
            public decimal ValorDias;
            public decimal ValorOpcional1;
            public decimal ValorOpcional2;
            /// <summary>
            /// May be null, unlike Arreglos, which starts as an empty dictionary and is null only
            /// if reassigned.
            /// </summary>
            public Dictionary<string, decimal>? Variables;
            public bool FaltaVariable;
            public string? PrimeraVariableFaltante;
            public Dictionary<int, decimal[]> Arreglos = new Dictionary<int, decimal[]>();
        }
    }
    #endregion
}
