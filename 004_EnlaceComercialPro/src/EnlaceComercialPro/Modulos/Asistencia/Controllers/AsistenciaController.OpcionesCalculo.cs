/*
 * Members of the attendance controller that the ActaYRelay piece and SynoBex's Hora piece call and that stand in none of
 * the parts, written from their callers: the time zones of the time endpoint (over ZonasHorarias),
 * the active work centres and the kiosks' clocks (over the module's data classes), the incidence-table
 * check on any connection, the readers of the calculation options (holidays, justifications,
 * decisions, overtime, centre supervisors and the overtime thresholds) and the file name of the
 * absence record.
 */
using System.Data;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Zonas horarias que se pueden elegir (el catálogo de ZonasHorarias).</summary>
    private static class ZonaHoraria
    {
        public static bool EsValida(string id) => ZonasHorarias.EsValida(id);
        public static DateTime Ahora(string zonaId, DateTime? utc) => ZonasHorarias.Ahora(zonaId, utc);
        public static (string Id, string Nombre)[] Disponibles() => ZonasHorarias.Lista;
    }

    /// <summary>Centros de trabajo activos (Id, Nombre).</summary>
    private static Task<List<(int Id, string Nombre)>> CentrosAsync(IDbConnection db) => PersonalDatos.CentrosActivosAsync(db);

    /// <summary>Los relojes (kioscos) con su reloj en vivo.</summary>
    private static Task<IEnumerable<(int Id, string Nombre, int? CentroId, string? Activo, int? OffsetMin, int? DesfaseSeg, DateTime? Vista)>>
        RelojesAsync(IDbConnection db) => DispositivosDatos.RelojesAsync(db);

    /// <summary>La misma comprobación de tablas de incidencias, sobre cualquier conexión.</summary>
    private static Task<bool> TablasIncidenciasAsync(IDbConnection db) => AsistenciaIncidenciasDatos.TablasListasAsync(db, 1);

    private static Task<List<(DateTime Dia, string Nombre)>> CargarFestivosAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => FestivosDatos.RangoAsync(db, desde, hasta);

    private static Task<List<JustRow>> CargarJustificantesAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => JustificantesDatos.VigentesAsync(db, desde, hasta);

    private static Task<List<(int ExpedienteID, DateTime Dia, string Decision)>> CargarDecisionesAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => JustificantesDatos.DecisionesAsync(db, desde, hasta);

    private static Task<List<HeRow>> CargarHorasExtraAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => HorasExtraDatos.RangoAsync(db, desde, hasta);

    private static Task<List<(int CentroId, string Usuario)>> CargarEncargadosAsync(IDbConnection db) => EncargadosDatos.TodosAsync(db);

    /// <summary>Ajustes de horas extra ("HE.*") guardados en la configuración de asistencia; vacío sin la tabla.</summary>
    private static async Task<Dictionary<string, string>> CargarConfigNominaAsync(IDbConnection db)
        => await AsistConfigDatos.ExisteAsync(db) ? await AsistConfigDatos.LeerPrefijoAsync(db, "HE.") : new Dictionary<string, string>();

    /// <summary>Nombre del archivo del acta: el del trabajador sin caracteres de ruta, y su Id.</summary>
    private static string NombreActa(string nombre, int id)
    {
        var limpio = Regex.Replace((nombre ?? "").Trim(), @"[^\p{L}\p{Nd}_-]+", "_").Trim('_');
        return $"ActaFaltas_{(limpio.Length > 0 ? limpio : id.ToString())}_{id}.pdf";
    }
}
