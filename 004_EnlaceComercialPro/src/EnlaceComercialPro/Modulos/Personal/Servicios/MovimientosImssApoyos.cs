/*
 * Names the IMSS movements controller's pieces (MovimientosImssController.Patron.cs, .8.cs) call, joined
 * to where the work is already built: the .sua reading (MovimientosImssService.LeerSuaAsync), the
 * employer's e.firma check and storage (FielPatron, FielDatos), the key/value settings (IntConfig)
 * and the HR log (Bitacora).
 */
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Forwards to MovimientosImssService.LeerSuaAsync, with forzar defaulting to false, just as
/// SuaServicio.ObtenerAsync does.
/// </summary>
public static class SuaService
{
    public static Task<(bool Ok, string? Error, SuaDatos? Datos)> ObtenerDatosAsync(
        string connectionString, ILogger log, bool forzar = false, CancellationToken ct = default) =>
        MovimientosImssService.LeerSuaAsync(connectionString, log, forzar, ct);
}

public static class SuaServicio
{
    public static Task<(bool Ok, string? Error, SuaDatos? Datos)> ObtenerAsync(
        string connectionString, ILogger log, bool forzar = false, CancellationToken ct = default) =>
        MovimientosImssService.LeerSuaAsync(connectionString, log, forzar, ct);
}

public static class FielService
{
    public static FielPatron.Resultado VerificarVinculoFiel(byte[] cer, byte[] key, string password) =>
        FielPatron.Validar(cer, key, password);

    /// <summary>
    /// Null rfc, numeroCert and emisor are stored as empty strings, and the write joins the
    /// caller's transaction.
    /// </summary>
    public static Task GuardarExpedienteFielAsync(SqlConnection db, SqlTransaction tx, string? rfc, byte[] certificado,
        byte[] llaveCifrada, byte[] claveCifrada, string? numeroCert, string? emisor) =>
        FielDatos.GuardarAsync(db, tx, rfc ?? "", certificado, llaveCifrada, claveCifrada, numeroCert ?? "", emisor ?? "");
}

public static class FielVaultProtector
{
    /// <summary>
    /// The bytes are encrypted by FielPatron.Cifrar.
    /// </summary>
    public static byte[] ProtegerBytes(byte[] datos) => FielPatron.Cifrar(datos);
}

public static class PersonalConexionExtensiones
{
    /// <summary>
    /// IntConfig updates the key and inserts it only when no row was updated, outside any
    /// transaction.
    /// </summary>
    public static Task GuardarParametroAsync(this SqlConnection db, string clave, string valor) =>
        IntConfig.GuardarAsync(db, clave, valor);

    /// <summary>
    /// Writes the log entry without a transaction, because null is passed as the last argument.
    /// </summary>
    public static Task RegistrarBitacoraPersonalAsync(this SqlConnection db, string usuario, string accion, string detalle, string? ip) =>
        Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, null);
}
