/*
 * Readers and writers of a supervisor's decisions on a day (AsistenciaController.Autorizaciones.cs), written from
 * their calls and joined to the module's data classes: the employee's file, shift history, shift
 * with its rest roster, punches, the centre's clock, overtime and justification requests.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaData
{
    /// <summary>The employee's id, shift and work centre; Id 0 when the file does not exist.</summary>
    public static Task<(int Id, int? TurnoId, int? CentroId)> ExpedienteAsistenciaAsync(IDbConnection db, int expedienteId) =>
        db.QueryFirstOrDefaultAsync<(int, int?, int?)>(
            "SELECT Id, TurnoId, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id = expedienteId });

    public static Task<Dictionary<int, List<TurnoPeriodo>>> TurnosPorPeriodoAsync(IDbConnection db, IEnumerable<int> expedientes,
        DateTime desde, DateTime hasta, bool sinPermutas) =>
        AsistenciaTurnoHist.CargarAsync(db, expedientes, desde, hasta, sinPermutas);

    public static int? TurnoVigente(Dictionary<int, List<TurnoPeriodo>> periodos, int expedienteId, DateTime fecha, int? actual) =>
        AsistenciaTurnoHist.TurnoEn(periodos, expedienteId, fecha, actual);

    public static Task<AsistenciaCalculo.Turno?> TurnoAsync(IDbConnection db, int? turnoId, int? centroId, DateTime fecha, IDbTransaction? tx) =>
        ObtenerTurnoAsync(db, turnoId, centroId, fecha, 0);

    public static Task<AsistenciaCalculo.Turno?> TurnoConExcepcionesAsync(IDbConnection db, AsistenciaCalculo.Turno? turno, int expedienteId, DateTime desde, DateTime hasta) =>
        AjustarTurnoAsync(db, turno, expedienteId, desde, hasta);

    public static Task<IEnumerable<AsistenciaCalculo.Checada>> ChecadasAsync(IDbConnection db, int expedienteId, DateTime desde, DateTime hasta) =>
        ChecadasDatos.EnVentanaAsync(db, expedienteId, desde, hasta);

    public static Task<DateTime> AhoraCentroAsync(IDbConnection db, int? centroId) => RelojAsistencia.AhoraAsync(db, centroId);

    public static Task GuardarHoraExtraAsync(IDbConnection db, int expedienteId, DateTime fecha, int detectados, int autorizados,
        string estado, string? nota, string? usuario) =>
        HorasExtraDatos.GuardarAsync(db, expedienteId, fecha, detectados, autorizados, estado, nota, usuario);

    public static Task<JustRow?> ResolverJustificanteAsync(IDbConnection db, int id) => JustificantesDatos.ObtenerAsync(db, id);

    public static Task ResolverJustificanteUpdateAsync(IDbConnection db, int id, bool aprobar, string usuario, string? nota) =>
        JustificantesDatos.ResolverAsync(db, id, aprobar, usuario, nota);
}
