/*
 * The payroll-crew adjustment reader and the kardex cycle helpers that the live attendance boards
 * (the controller's Tableros piece) call, written from those calls with only the members called. The crews are
 * the expedientes grouped by position; the adjustments and the cycles are read from and written to
 * the tables the Tableros piece's own SQL names (asist_ajustes, asist_kardex), with values as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    public static class AsistenciaNomina
    {
        /// <summary>Empleado de nómina con los ajustes de asistencia que le tocan.</summary>
        public class EmpNom
        {
            public EmpRef Emp { get; set; } = new();
            public List<AjusteDia> Ajustes { get; set; } = [];
        }

        public sealed class EmpRef { public int Id { get; set; } }

        /// <summary>Ajuste guardado de un día (clase y etiqueta fijadas sobre el calculado).</summary>
        public sealed class AjusteDia
        {
            public int ExpedienteId { get; set; }
            public DateTime Fecha { get; set; }
            public string Clase { get; set; } = "";
            public string? Etiqueta { get; set; }
        }
    }

    /// <summary>Cuadrillas de pago: los expedientes activos agrupados por puesto.</summary>
    public static class NominaService
    {
        public sealed class Cuadrilla
        {
            public int PuestoId { get; set; }
            public HashSet<int> Miembros { get; } = [];
        }

        public sealed class OperPay
        {
            public Dictionary<int, Cuadrilla> Cuadrillas { get; } = [];
            public Dictionary<int, int> PosByEmp { get; } = [];
        }

        public static async Task<OperPay> CargarOperPayAsync(string? cs, SqlConnection con)
        {
            var pay = new OperPay();
            foreach (var (id, puesto) in await con.QueryAsync<(int, int)>(
                "SELECT Id, PuestoId FROM ECP_EmpleadoExpediente WHERE Estatus = 'ACTIVO' AND PuestoId IS NOT NULL"))
            {
                pay.PosByEmp[id] = puesto;
                if (!pay.Cuadrillas.TryGetValue(puesto, out var c)) pay.Cuadrillas[puesto] = c = new Cuadrilla { PuestoId = puesto };
                c.Miembros.Add(id);
            }
            return pay;
        }

        /// <summary>Ajustes guardados de los expedientes de la malla (desde la fecha dada, si la hay).</summary>
        public static async Task<List<AsistenciaNomina.AjusteDia>> LeerAjustesAsync(SqlConnection con, IEnumerable<int> malla, DateTime? desde)
        {
            // Una base sin la tabla de ajustes no tiene ajustes que repartir.
            if (!await EnlaceComercialPro.Modulos.Plataforma.Datos.EsquemaDatos.ExisteObjetoAsync(con, "dbo.asist_ajustes")) return [];
            return (await con.QueryAsync<AsistenciaNomina.AjusteDia>(
                @"SELECT ExpedienteId, CAST(Fecha AS DATE) AS Fecha, Clase, Etiqueta FROM asist_ajustes
                  WHERE ExpedienteId IN @ids AND (@desde IS NULL OR Fecha >= @desde)",
                new { ids = malla.ToArray(), desde })).ToList();
        }
    }

    /// <summary>Reparto de los ajustes de la cuadrilla afectada.</summary>
    public static class OperEventos
    {
        /// <summary>Deja al empleado solo los ajustes del periodo de los miembros de su cuadrilla.</summary>
        public static void InyectarAfectadosOriginales(AsistenciaNomina.EmpNom en, DateTime desde, DateTime hasta,
            NominaService.Cuadrilla? cuadrilla, NominaService.OperPay pay)
        {
            en.Ajustes = en.Ajustes
                .Where(a => a.Fecha.Date >= desde.Date && a.Fecha.Date <= hasta.Date
                    && (a.ExpedienteId == en.Emp.Id || cuadrilla?.Miembros.Contains(a.ExpedienteId) == true))
                .ToList();
        }
    }
}

namespace EnlaceComercialPro.Modulos.Kardex.Servicios
{
    /// <summary>Alta de movimientos de ciclo en asist_kardex, sin encimarse con los existentes.</summary>
    public sealed class MovimientoControl
    {
        public async Task<(List<dynamic>? lista, (DateTime? disp, DateTime ocupadoyA)? conflicto)> AltaAsync(
            SqlConnection con, SqlTransaction tx, int empId, DateTime inicio, DateTime? fin, bool reemplazar, bool mixto)
        {
            var choque = await con.QueryFirstOrDefaultAsync<(DateTime Inicio, DateTime? Fin)?>(
                @"SELECT TOP 1 CAST(FechaInicio AS DATE), CAST(FechaFin AS DATE) FROM asist_kardex
                  WHERE ExpedienteId = @empId AND FechaInicio <= ISNULL(@fin, '9999-12-31')
                    AND ISNULL(FechaFin, '9999-12-31') >= @inicio
                  ORDER BY FechaInicio DESC", new { empId, inicio, fin }, tx);
            if (choque is { } c && !reemplazar)
                return (null, (c.Fin?.AddDays(1), c.Fin ?? DateTime.MaxValue.Date));
            await con.ExecuteAsync(
                @"INSERT INTO asist_kardex (ExpedienteId, FechaInicio, FechaFin, HistoriaId, Origen, KardexPadreId)
                  VALUES (@empId, @inicio, @fin, NULL, @origen, NULL)",
                new { empId, inicio, fin, origen = mixto ? "AltaMixta" : "Alta" }, tx);
            return ([new { inicio, fin }], null);
        }
    }
}

namespace EnlaceComercialPro.Modulos.Kardex.Valoracion
{
    /// <summary>Periodos de aniversario de un ciclo.</summary>
    public static class Aniversario
    {
        /// <summary>Del inicio al día previo del último aniversario cumplido dentro del ciclo; sin fin si no cumple un año.</summary>
        public static (DateTime Inicio, DateTime? Fin) Calcular(DateTime inicio, DateTime fin)
        {
            var n = 0;
            while (inicio.AddYears(n + 1) <= fin.AddDays(1)) n++;
            return (inicio, n == 0 ? null : inicio.AddYears(n).AddDays(-1));
        }

        /// <summary>Recorre el fin del periodo al sábado o domingo siguiente (día libre al cierre).</summary>
        public static (DateTime Inicio, DateTime Fin) CanonDiaLibreV2(DateTime inicio, DateTime fin)
        {
            var f = fin.Date;
            while (f.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday)) f = f.AddDays(1);
            return (inicio.Date, f);
        }
    }
}
