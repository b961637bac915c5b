using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using OtpNet;

namespace EnlaceComercialPro.Services.Crm.Auth;

/// <summary>
/// Implementación de 2FA con TOTP (RFC 6238). Pensada para acciones
/// críticas del CRM: cambio de contraseña propia, aprobación de
/// cotizaciones vía token firmado, acciones desde Help Desk externo, etc.
///
/// El secreto TOTP se guarda ENCRIPTADO en ECP_Usuarios.TotpSecret usando
/// SecureConfigService (el mismo que cifra la cadena de conexión a la BD).
/// Los backup codes se guardan como hashes SHA256 en un arreglo JSON.
///
/// FORMATO EN BASE DE DATOS:
///   TotpSecret         NVARCHAR(512) — Base32 cifrado (enc$...)
///   TotpHabilitado     BIT NOT NULL DEFAULT 0 — ¿el usuario ya confirmó el setup?
///   TotpBackupCodes    NVARCHAR(MAX) — JSON ["<SHA256>", ...]
///
/// Los códigos de respaldo son de uso único: al validar uno con éxito se quita
/// de la lista y nunca más sirve.
/// </summary>
public class Totp2FAService : ITotp2FAService
{
    private readonly IConfiguration _config;

    public Totp2FAService(IConfiguration config)
    {
        _config = config;
    }

    private SqlConnection NewConn()
    {
        string connStr = _config.GetConnectionString("ConexionZALSAZO") ?? "";
        return new SqlConnection(SecureConfigService.Decrypt(connStr));
    }

    public async Task<(string secretoManual, string urlOtpAuth, string[] backupCodesPlanos)> IniciarSetupAsync(
        string usuario, string emisor = "EnlaceComercialPro")
    {
        // 20 bytes = 32 chars Base32 (estándar)
        var secretBytes = KeyGeneration.GenerateRandomKey(20);
        string secretBase32 = Base32Encoding.ToString(secretBytes);

        string secretCifrado = SecureConfigService.Encrypt(secretBase32);

        // Códigos de respaldo planos (los muestra el frontend UNA sola vez)
        var backupPlanos = new List<string>();
        var backupHashes = new List<string>();
        for (int i = 0; i < 10; i++)
        {
            string cod = RandomNumberGenerator.GetInt32(10000000, 99999999).ToString();
            backupPlanos.Add(cod);
            backupHashes.Add(HashSha256(cod));
        }

        using var db = NewConn();
        await db.ExecuteAsync(@"
                UPDATE ECP_Usuarios
                   SET TotpSecret = @s, TotpHabilitado = 0, TotpBackupCodes = @b
                 WHERE Usuario = @u",
            new { u = usuario, s = secretCifrado, b = JsonSerializer.Serialize(backupHashes) });

        string urlOtpAuth = $"otpauth://totp/{Uri.EscapeDataString(emisor)}:{Uri.EscapeDataString(usuario)}?secret={secretBase32}&issuer={Uri.EscapeDataString(emisor)}&algorithm=SHA1&digits=6&period=30";

        return (secretBase32, urlOtpAuth, backupPlanos.ToArray());
    }

    public async Task<bool> ConfirmarSetupAsync(string usuario, string codigo)
    {
        bool ok = await ValidarCodigoInternoAsync(usuario, codigo);
        if (!ok) return false;

        using var db = NewConn();
        await db.ExecuteAsync(
            "UPDATE ECP_Usuarios SET TotpHabilitado = 1 WHERE Usuario = @u",
            new { u = usuario });
        return true;
    }

    public async Task<bool> ValidarCodigoAsync(string usuario, string codigo)
    {
        // Consulta también si el usuario tiene 2FA habilitado (TotpHabilitado=1).
        // Si no está habilitado, siempre devolvemos true — el 2FA es opcional.
        using var db = NewConn();
        var habilitado = await db.ExecuteScalarAsync<bool>(
            "SELECT ISNULL(TotpHabilitado, 0) FROM ECP_Usuarios WHERE Usuario = @u",
            new { u = usuario });

        if (!habilitado) return true; // 2FA no activado: acceso directo

        return await ValidarCodigoInternoAsync(usuario, codigo);
    }

    private async Task<bool> ValidarCodigoInternoAsync(string usuario, string codigo)
    {
        if (string.IsNullOrWhiteSpace(codigo)) return false;

        using var db = NewConn();
        string? secretCifrado = await db.ExecuteScalarAsync<string?>(
            "SELECT TotpSecret FROM ECP_Usuarios WHERE Usuario = @u",
            new { u = usuario });

        if (string.IsNullOrWhiteSpace(secretCifrado)) return false;

        string secretBase32 = SecureConfigService.Decrypt(secretCifrado);
        if (string.IsNullOrWhiteSpace(secretBase32)) return false;

        var totp = new Totp(Base32Encoding.ToBytes(secretBase32), step: 30, mode: OtpHashMode.Sha1, totpSize: 6);
        bool valido = totp.VerifyTotp(codigo.Trim(), out _, new VerificationWindow(previous: 1, future: 1));
        return valido;
    }

    public async Task<bool> ValidarBackupAsync(string usuario, string codigoBackup)
    {
        using var db = NewConn();
        string? backupJson = await db.ExecuteScalarAsync<string?>(
            "SELECT TotpBackupCodes FROM ECP_Usuarios WHERE Usuario = @u",
            new { u = usuario });

        if (string.IsNullOrWhiteSpace(backupJson)) return false;

        List<string>? hashes;
        try { hashes = JsonSerializer.Deserialize<List<string>>(backupJson); }
        catch { return false; }

        if (hashes == null) return false;

        string inputHash = HashSha256(codigoBackup.Trim());
        int idx = hashes.IndexOf(inputHash);
        if (idx < 0) return false;  // no coincide con ninguno de respaldo

        hashes.RemoveAt(idx);        // código de un solo uso — se invalida

        await db.ExecuteAsync(
            "UPDATE ECP_Usuarios SET TotpBackupCodes = @b WHERE Usuario = @u",
            new { u = usuario, b = JsonSerializer.Serialize(hashes) });

        return true;
    }

    public async Task DesactivarAsync(string usuario)
    {
        using var db = NewConn();
        await db.ExecuteAsync(@"
                UPDATE ECP_Usuarios
                   SET TotpHabilitado = 0, TotpSecret = NULL, TotpBackupCodes = NULL
                 WHERE Usuario = @u",
            new { u = usuario });
    }


    public async Task<bool> EstaHabilitadoAsync(string usuario)
    {
        using var db = NewConn();
        var habilitado = await db.ExecuteScalarAsync<bool>(
            "SELECT ISNULL(TotpHabilitado, 0) FROM ECP_Usuarios WHERE Usuario = @u",
            new { u = usuario });
        return habilitado;
    }

    public async Task<(string secretoManual, string urlOtpAuth)?> ObtenerSetupPendienteAsync(
        string usuario, string emisor = "EnlaceComercialPro")
    {
        using var db = NewConn();
        var row = await db.QueryFirstOrDefaultAsync<(string? Secret, bool Habilitado)>(
            "SELECT TotpSecret AS Secret, ISNULL(TotpHabilitado,0) AS Habilitado FROM ECP_Usuarios WHERE Usuario = @u",
            new { u = usuario });

        if (string.IsNullOrWhiteSpace(row.Secret) || row.Habilitado) return null;

        string? secretoDescifrado = SecureConfigService.Decrypt(row.Secret);
        if (string.IsNullOrWhiteSpace(secretoDescifrado)) return null;

        string urlOtpAuth = $"otpauth://totp/{Uri.EscapeDataString(emisor)}:{Uri.EscapeDataString(usuario)}?secret={secretoDescifrado}&issuer={Uri.EscapeDataString(emisor)}&algorithm=SHA1&digits=6&period=30";
        return (secretoDescifrado, urlOtpAuth);
    }

    private static string HashSha256(string s)
    {
        using var sha = SHA256.Create();
        return Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(s)));
    }

}
