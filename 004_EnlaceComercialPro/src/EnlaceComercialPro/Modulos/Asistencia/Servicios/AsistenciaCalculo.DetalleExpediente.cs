/*
 * Members of AsistenciaCalculo that the attendance controller's expediente detail (the AgregarJustificante piece) calls
 * and that the class lacks, written from that caller: the expediente's shift keys and own rest
 * pattern, its shift, its temporary shift changes and one day of the detail. They read through the
 * module's own readers (SynoBex PersonalDatos, TurnosDatos, AsistenciaDescanso, AsistenciaTurnoHist).
 */
using System.Data;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    /// <summary>
    /// El expediente (0 si no existe), las claves de su turno (turno asignado y centro) y su propio
    /// rol de descanso (patrón y día ancla).
    /// </summary>
    public static async Task<(int Codigo, int? TurnoId, int? CentroId, string? Patron, DateTime? Inicio)> ExpedienteAsync(
        IDbConnection db, int expedienteId)
    {
        var e = await PersonalDatos.ChecadorPorIdAsync(db, expedienteId);
        if (e == null) return (0, null, null, null, null);
        var hoy = DateTime.Today;
        var rol = (await AsistenciaDescanso.CargarAsync(db, new[] { e.Id }, hoy, hoy)).GetValueOrDefault(e.Id);
        return (e.Id, e.TurnoId, e.CentroTrabajoId, rol?.Patron, rol?.Inicio);
    }

    /// <summary>El turno asignado, si está activo; si no, el primero del centro.</summary>
    public static async Task<Turno?> TurnoAsync(IDbConnection db, int? turnoId, int? centroId)
        => (turnoId is > 0 ? await TurnosDatos.ActivoPorIdAsync(db, turnoId.Value) : null)
           ?? await TurnosDatos.PrimeroDelCentroAsync(db, centroId);

    /// <summary>
    /// Cambios de turno temporales (de un día, con nota) del expediente desde el primer día que el
    /// detalle muestra (hoy menos 30) hasta <paramref name="hasta"/>.
    /// </summary>
    public static async Task<List<dynamic>> TurnosTemporalesAsync(IDbConnection db, int expedienteId, DateTime hasta)
    {
        var hist = await AsistenciaTurnoHist.CargarAsync(db, new[] { expedienteId }, DateTime.Today.AddDays(-30), hasta);
        return hist.GetValueOrDefault(expedienteId, new List<TurnoPeriodo>())
            .Where(p => p.Nota != null)
            .Select(p => (dynamic)new { Fecha = p.Inicio, p.TurnoId, p.Nota })
            .ToList();
    }

    /// <summary>
    /// Un día del detalle: si se labora con el turno (su rol con cambios y roles anteriores), si se
    /// labora según el patrón propio, y si es día sucio (el turno difiere del patrón fuera de un
    /// cambio temporal).
    /// </summary>
    public static object DetalleDia(DateTime dia, Turno? t, RolDescanso rolSolo, bool cambioTemporal)
    {
        var labora = t?.Labora(dia);
        var segunPatron = rolSolo.Labora(dia);
        return new
        {
            fecha = dia.ToString("yyyy-MM-dd"),
            labora,
            patron = segunPatron,
            temporal = cambioTemporal,
            sucio = !cambioTemporal && labora.HasValue && segunPatron.HasValue && labora != segunPatron,
        };
    }
}
