/*
 * What MovilAsistenciaController calls, written from its calls and joined to the module's built
 * classes: the home screen and the clock-in link (MovilAsistenciaServicio), the employee gate
 * (ECP_EmpleadoExpediente, the employee table the module's own SQL reads), the app functions
 * (AsistenciaData), the personal-data link of the Personal module (SolicitudesCambioService, links
 * with origin "APP") and the face-capture link (AsistenciaEnlace with origin ROSTRO).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace SynoBex.Modulos.Asistencia.Controllers;

/// <summary>
/// Static pass-through layer: its constants copy rules from the attendance and personal modules,
/// and each method forwards to one module call with at most a small adaptation of its arguments or
/// result.
/// </summary>
public static class AsistenciaApp
{
    /// <summary>
    /// These names are re-exported so that callers need only this class to name the app functions.
    /// </summary>
    public const string FuncionChecar = AsistenciaData.FuncionChecar;
    public const string FuncionConsulta = AsistenciaData.FuncionConsulta;
    public const string FuncionPermiso = AsistenciaData.FuncionPermiso;
    public const string FuncionOlvido = AsistenciaData.FuncionOlvido;
    public const string FuncionDatos = AsistenciaData.FuncionDatos;

    /// <summary>"1,&lt;id&gt;" si el expediente está activo.</summary>
    public const string ConsultaPuerta =
        "SELECT CONCAT(CASE WHEN Estatus='ACTIVO' THEN 1 ELSE 0 END, ',', Id) FROM ECP_EmpleadoExpediente WHERE Id=@exp";
    /// <summary>"1,&lt;celular&gt;" si el expediente está activo.</summary>
    public const string ConsultaDatos =
        "SELECT CONCAT(CASE WHEN Estatus='ACTIVO' THEN 1 ELSE 0 END, ',', ISNULL(Celular,'')) FROM ECP_EmpleadoExpediente WHERE Id=@exp";

    public const string ModuloDatos = "datos";
    public const string ModuloRostro = "rostro";
    /// <summary>
    /// Const values from other classes are fixed into this class at compile time, so these copies
    /// always equal their sources.
    /// </summary>
    public const string MensajeSinTablasDatos = ReglasMovilAsistencia.MsgDatosNoDisponible;

    public const string TipoDatos = "APP";
    /// <summary>
    /// This value is in hours; EnlacesEmitidosAsync multiplies it by 60, so a value of 1 means a
    /// 60-minute window.
    /// </summary>
    public const int HorasVentana = 1;
    public const int TopeEnlaces = ReglasMovilAsistencia.TopeEnlacesDatosHora;
    public const int TopeRostro = ReglasMovilAsistencia.TopeEnlacesHora;
    public const int VigenciaDatos = SolicitudesCambioService.MinutosWhatsApp;
    public const string RutaDatos = "personal/datos";

    public const string TablaRostro = "dbo.MaestroAsistenciaChecadas";
    public const string ColumnaRostro = "RostroResultado";
    public const string PropositoRostro = EnlaceChecada.OrigenRostro;

    /// <summary>
    /// Uses the server's local clock, not any centre's date.
    /// </summary>
    public static DateTime Ahora() => DateTime.Now;

    public static Task<InicioAsistApp> InicioAsync(string conexion, int expedienteId, DateTime ahora, ILogger log) =>
        MovilAsistenciaServicio.InicioAsync(conexion, expedienteId, ahora, log);

    public static Task<(EstadoAsistApp, string?)> EnlaceAsync(string conexion, string empresa, int expedienteId, string? tipo) =>
        MovilAsistenciaServicio.EnlaceChecadaAsync(conexion, empresa, expedienteId, tipo);

    /// <summary>
    /// Returns the scalar of whichever query is passed. With ConsultaPuerta, an active record 7
    /// yields "1,7", an inactive one yields "0,7", and a missing one yields null.
    /// </summary>
    public static Task<string?> EstadoEmpleadoAsync(SqlConnection db, int expedienteId, string consulta) =>
        db.ExecuteScalarAsync<string?>(consulta, new { exp = expedienteId });

    public static Task<Dictionary<string, bool>> FuncionesWebAsync(SqlConnection db) => AsistenciaData.ObtenerFuncionesAsync(db);

    /// <summary>
    /// Any module value other than "rostro" checks the personal-data request tables, not only
    /// "datos".
    /// </summary>
    public static Task<bool> TablasListasAsync(SqlConnection db, string modulo) =>
        modulo == ModuloRostro ? RostrosDatos.TablaAsync(db) : SolicitudesCambioDatos.TablasAsync(db);

    /// <summary>
    /// Converts hours to minutes for the data call, so horas 2 becomes 120.
    /// </summary>
    public static Task<int> EnlacesEmitidosAsync(SqlConnection db, int expedienteId, string tipo, int horas) =>
        SolicitudesCambioDatos.EnlacesRecientesAsync(db, expedienteId, tipo, horas * 60);

    /// <summary>
    /// The ! operator only silences the nullable warning, so a null usuario still reaches
    /// CrearEnlaceAsync.
    /// </summary>
    public static Task<string> TokenEnlaceAsync(SqlConnection db, string empresa, int expedienteId, string tipo, int minutos, string? usuario) =>
        SolicitudesCambioService.CrearEnlaceAsync(db, empresa, expedienteId, tipo, minutos, usuario!);

    public static Task<bool> FotoListaAsync(SqlConnection db) => RostroSolicitud.DisponibleAsync(db);

    public static Task<bool> ColumnaExisteAsync(SqlConnection db, string tabla, string columna) => db.ExisteColumnaAsync(tabla, columna);

    /// <summary>Solicitudes de foto de rostro del expediente en las últimas horas.</summary>
    public static async Task<int> CapturasRostroAsync(SqlConnection db, int expedienteId, int horas) =>
        (await SolicitudesCambioDatos.DeExpedienteAsync(db, expedienteId, 100))
            .Count(s => s.Campo == SolicitudCambioReglas.CapFotoRostro && s.FechaAlta >= DateTime.Now.AddHours(-horas));

    /// <summary>
    /// The ! operators on tipo, telefono and creadoPor change no values, so nulls pass through to
    /// AsistenciaEnlace.CrearAsync unchanged.
    /// </summary>
    public static Task<string> TokenMarcaAsync(SqlConnection db, string empresa, int expedienteId, string? tipo, string? telefono,
        int minutos, string origen, string? creadoPor) =>
        AsistenciaEnlace.CrearAsync(db, empresa, expedienteId, tipo!, telefono!, minutos, origen, creadoPor!);
}
