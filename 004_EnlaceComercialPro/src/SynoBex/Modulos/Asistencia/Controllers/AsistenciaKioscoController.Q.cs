/*
 * Q: what AsistenciaKioscoController calls, written from its calls and joined to the module's built
 * data classes and rules: the kiosk device (DispositivosDatos), the employee (PersonalDatos,
 * ECP_EmpleadoExpediente), shifts (TurnosDatos, AsistenciaTurnoHist, AsistenciaDescanso), punches
 * (ChecadasDatos), module settings (AsistConfigDatos), the centre clock (RelojAsistencia) and the
 * face references (RostrosDatos). The device token is stored as its SHA-256 hex
 * (AsistenciaCalculo.Sha256Hex). No column of the source holds a kiosk's system and browser, so
 * that heartbeat is parsed but not stored.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Asistencia.Datos;

namespace SynoBex.Modulos.Asistencia.Controllers;

/// <summary>
/// Collects in one class the calls the kiosk controller makes. Most members pass their arguments
/// unchanged to a data or rule class of the attendance module; a few do their own small piece of
/// work. Devices are found by the SHA-256 hex of their token, so a raw token must go through
/// KioscoTokenHash before GetKioscoPorTokenAsync. Employees can be found by number, by badge QR or
/// by id, and each lookup yields an EmpleadoChecador. The class keeps no state, and database
/// members use the connection the caller passes in.
/// </summary>
internal static class Q
{
    /// <summary>
    /// Reads RostroServicio.Configurado on every access, so a change there shows up on the next
    /// read.
    /// </summary>
    public static bool RostroHabilitado => RostroServicio.Configurado;

    public static string KioscoTokenHash(string token) => AsistenciaCalculo.Sha256Hex(token);
    public static Task<bool> KioscoDisponibleAsync(IDbConnection db) => DispositivosDatos.ExisteTablaAsync(db);
    /// <summary>
    /// Expects the hash from KioscoTokenHash, not the raw token.
    /// </summary>
    public static Task<DispositivoKiosco?> GetKioscoPorTokenAsync(IDbConnection db, string hash) => DispositivosDatos.ActivoPorTokenAsync(db, hash);
    public static Task TocarDispositivoAsync(IDbConnection db, int id, string? ip) => DispositivosDatos.TocarAsync(db, id, ip);
    /// <summary>
    /// This is the address of the connection's peer; no forwarding header is read here. It is null
    /// when the address is unknown.
    /// </summary>
    public static string? ClientIp(HttpContext ctx) => ctx.Connection.RemoteIpAddress?.ToString();
    public static Task GuardarCamaraMalAsync(IDbConnection db, int id, string camara) => DispositivosDatos.CamaraAsync(db, id, camara);
    public static Task LatidoRelojAsync(IDbConnection db, int id, string? zona, int? offset, int? desfase) => DispositivosDatos.RelojAsync(db, id, zona, offset, desfase);
    /// <summary>
    /// Returns a task that is already complete and reads none of its arguments.
    /// </summary>
    public static Task LatidoDispositivoAsync(IDbConnection db, int id, string? sistema, string? navegador) => Task.CompletedTask;

    /// <summary>Sistema y navegador del user agent; null si no se reconoce ninguno.</summary>
    public static (string?, string?)? SistemaYNavegador(string? ua)
    {
        // Null is treated as empty, which matches nothing and so gives a null result.
        ua ??= "";
        // Android is tested before Linux, and iPhone/iPad before "Mac OS", because Android agents
        // also contain "Linux" and iOS agents contain "like Mac OS X".
        string? so = ua.Contains("Android") ? "Android" : ua.Contains("iPhone") || ua.Contains("iPad") ? "iOS"
            : ua.Contains("Windows") ? "Windows" : ua.Contains("Mac OS") ? "macOS" : ua.Contains("Linux") ? "Linux" : null;
        // Edge and Opera agents also carry "Chrome/" and "Safari/", so the more specific tokens
        // are tested first. For example, an agent with "Windows", "Chrome/" and "Edg/" gives
        // ("Windows", "Edge").
        string? nav = ua.Contains("Edg/") ? "Edge" : ua.Contains("OPR/") ? "Opera" : ua.Contains("Chrome/") ? "Chrome"
            : ua.Contains("Firefox/") ? "Firefox" : ua.Contains("Safari/") ? "Safari" : null;
        // If only one of the two is recognised, the tuple is still returned with the other member
        // null.
        return so == null && nav == null ? null : (so, nav);
    }

    public static Task<string?> CfgGetAsync(IDbConnection db, string clave) => AsistConfigDatos.ValorAsync(db, clave);
    public static Task<bool> AsistenciaActivaAsync(IDbConnection db) => ChecadasDatos.TablasAsync(db);
    public static Task<DateTime> NowAsync(IDbConnection db, int? centroId) => RelojAsistencia.AhoraAsync(db, centroId);

    /// <summary>
    /// The four PIN members all pass the same id to DispositivosDatos, which keeps the lock time
    /// and the failure count.
    /// </summary>
    public static Task<DateTime?> BloqueoPinHastaAsync(IDbConnection db, int id) => DispositivosDatos.PinBloqueoHastaAsync(db, id);
    public static Task<int> RegistrarIntentoPinAsync(IDbConnection db, int id) => DispositivosDatos.SumarFalloPinAsync(db, id);
    public static Task BloquearPinAsync(IDbConnection db, int id, DateTime hasta) => DispositivosDatos.BloquearPinAsync(db, id, hasta);
    public static Task ResetIntentosAsync(IDbConnection db, int id) => DispositivosDatos.LimpiarFallosPinAsync(db, id);
    /// <summary>
    /// Null and "" give false. Only '0' to '9' count, so "123" gives true and "12a" or non-ASCII
    /// digits give false.
    /// </summary>
    public static bool IsDigits(string? s) => !string.IsNullOrEmpty(s) && s.All(char.IsAsciiDigit);
    /// <summary>
    /// Always reads the same setting key. Surrounding spaces are trimmed, so " EMP " becomes "EMP",
    /// and a missing value gives "".
    /// </summary>
    public static async Task<string> PrefijoNumeroEmpleadoAsync(IDbConnection db, int? centroId) =>
        (await AsistConfigDatos.ValorAsync(db, "Asistencia.PrefijoNumero"))?.Trim() ?? "";

    /// <summary>
    /// Codigo must match exactly; only the first row is returned, and null when none matches. A
    /// null Estatus is read as ACTIVO.
    /// </summary>
    public static Task<EmpleadoChecador?> GetEmpleadoPorNumeroAsync(IDbConnection db, string numero) =>
        db.QueryFirstOrDefaultAsync<EmpleadoChecador?>(
            "SELECT Id, ISNULL(Estatus,'ACTIVO') AS Estatus, CentroTrabajoId, TurnoId FROM ECP_EmpleadoExpediente WHERE Codigo=@numero",
            new { numero });
    public static Task<EmpleadoChecador?> GetEmpleadoPorQrAsync(IDbConnection db, string qr) => PersonalDatos.ChecadorPorGafeteAsync(db, qr);
    public static Task<EmpleadoChecador?> GetEmpleadoPorIdAsync(IDbConnection db, int id) => PersonalDatos.ChecadorPorIdAsync(db, id);
    public static string? NormalizarQr(string? qr) => AsistenciaCalculo.TokenDeQr(qr!);
    public static Task<bool> UidYaRegistradoAsync(IDbConnection db, Guid uid) => ChecadasDatos.ExistePorUidAsync(db, uid);

    /// <summary>
    /// Resolves through the same call as GetTurnoDeCentroAsync below.
    /// </summary>
    public static Task<AsistenciaCalculo.Turno?> TurnoActualDeCentroAsync(IDbConnection db, int? centroId) => TurnosDatos.PrimeroDelCentroOSinCentroAsync(db, centroId);
    public static Task<AsistenciaCalculo.Turno?> FindTurnoAsync(IDbConnection db, int id) => TurnosDatos.ActivoPorIdAsync(db, id);
    public static Task<AsistenciaCalculo.Turno?> GetTurnoDeCentroAsync(IDbConnection db, int? centroId) => TurnosDatos.PrimeroDelCentroOSinCentroAsync(db, centroId);
    public static Task<List<AsistenciaCalculo.Turno>> ListarTurnosAsync(IDbConnection db, IDbTransaction? tx) => TurnosDatos.ActivosAsync(db, tx);

    /// <summary>El turno que el historial de turnos da al empleado ese día, si hay historial.</summary>
    public static async Task<int?> GetProgramadoDelDiaAsync(IDbConnection db, int expedienteId, DateTime fecha)
    {
        // If the shift-history source is not available, the method returns null without loading
        // anything.
        if (!await AsistenciaTurnoHist.DisponibleAsync(db)) return null;
        // Loads a single employee for a single day; the time part of fecha is dropped.
        var hist = await AsistenciaTurnoHist.CargarAsync(db, new[] { expedienteId }, fecha.Date, fecha.Date);
        return AsistenciaTurnoHist.TurnoEn(hist, expedienteId, fecha.Date, null);
    }

    public static Task<AsistenciaCalculo.Turno?> AplicarExcepcionesTurnoAsync(IDbConnection db, AsistenciaCalculo.Turno? turno, int expedienteId, DateTime desde, DateTime hasta) =>
        Cajeros.JornadaConCalendarioAsync(db, turno, expedienteId, desde, hasta);

    /// <summary>Checadas del empleado en [desde, hasta], la más reciente primero.</summary>
    public static async Task<List<(long Id, DateTime Cuando, string Tipo)>> ChecadasRecientesAsync(IDbConnection db, int expedienteId, DateTime desde, DateTime hasta) =>
        (await ChecadasDatos.UltimasAsync(db, expedienteId, desde.Date, hasta.Date)).Where(c => c.Cuando >= desde && c.Cuando <= hasta).ToList();

    public static Task<bool> TrabajaEnAsync(IDbConnection db, int expedienteId, int centroId, DateTime dia) =>
        EmpleadoLugaresDatos.CentroPermitidoAsync(db, expedienteId, centroId, dia);

    public static Task<long> InsertarMarcajeAsync(IDbConnection db, int expedienteId, DateTime cuando, string tipo, int dispositivoId, int? centroId,
        string estado, string? detalle, bool sinConexion, Guid? uid, string origen, string? rostroResultado, decimal? rostroScore) =>
        ChecadasDatos.InsertarTabletaAsync(db, expedienteId, cuando, tipo, dispositivoId, centroId, estado, detalle, sinConexion, uid, origen, rostroResultado, rostroScore);

    /// <summary>
    /// lugarId is passed on as given and may be null.
    /// </summary>
    public static Task AnotarMarcajeAsync(IDbConnection db, long id, string nota, int? lugarId) => ChecadasDatos.PonerChecoEnAsync(db, id, nota, lugarId);
    public static string RutaFotos(IConfiguration config, string empresa) => AsistenciaCalculo.RaizFotos(config, empresa);
    /// <summary>
    /// Stores the given relative path for the punch; the root folder comes from RutaFotos.
    /// </summary>
    public static Task GuardarFotoMarcajeAsync(IDbConnection db, long id, string relativa) => ChecadasDatos.PonerFotoAsync(db, id, relativa);
    /// <summary>
    /// Returns the stored feature bytes of each candidate employee for the centre.
    /// </summary>
    public static Task<List<(int ExpedienteId, byte[] Rasgos)>> ListarPlantillasRostroAsync(IDbConnection db, int? centroId) => RostrosDatos.CandidatosAsync(db, centroId);
}
