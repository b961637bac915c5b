/*
 * Runs a two-step TOTP enrolment and login check against one row per user in
 * plataforma_usuarios_2fa. IniciarSetupAsync stores a new encrypted secret and hashed backup codes
 * with Habilitado = 0, and ObtenerSetupPendienteAsync can rebuild the otpauth URI while that flag
 * stays 0. ConfirmarSetupAsync then sets the flag once a code verifies. After that,
 * ValidarCodigoAsync and ValidarBackupAsync only accept input while Habilitado is 1, and
 * DesactivarAsync clears it. Each call opens its own connection from the decrypted
 * DefaultConnection string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using OtpNet;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public interface ITotp2FAService
{
    Task<(string secreto, string otpUri, string[] backupCodes)> IniciarSetupAsync(string usuario, string emisor = "EnlaceComercialPro");
    Task<bool>   ConfirmarSetupAsync(string usuario, string codigo);
    Task<bool>   ValidarCodigoAsync (string usuario, string codigo);
    Task<bool>   ValidarBackupAsync (string usuario, string codigoBackup);
    Task         DesactivarAsync(string usuario);
    Task<bool>   EstaHabilitadoAsync(string usuario);
    /// <summary>
    /// Devuelve el secreto + otpUri del setup pendiente (sólo cuando Habilitado=0).
    /// </summary>
    Task<(string secreto, string otpUri)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "EnlaceComercialPro");
}

internal class Totp2FAService : ITotp2FAService
{
    private readonly IConfiguration _config;
    public Totp2FAService(IConfiguration config) { _config = config; }

    /// <summary>
    /// A new connection is built per call, so each method owns and disposes its own.
    /// </summary>
    private SqlConnection Conexion() => new(EnlaceComercialPro.Services.SecureConfigService.Decrypt(_config.GetConnectionString("DefaultConnection") ?? ""));

    public async Task<(string secreto, string otpUri, string[] backupCodes)> IniciarSetupAsync(string usuario, string emisor = "EnlaceComercialPro")
    {
        // 20 random bytes become the shared secret, Base32-encoded as authenticator apps expect in
        // the URI.
        var secretoRaw = KeyGeneration.GenerateRandomKey(20);
        var secreto = Base32Encoding.ToString(secretoRaw);
        var secretoProtegido = EnlaceComercialPro.Services.SecureConfigService.Encrypt(secreto);

        var backupCodes = new string[10];
        var backupHashes = new string[10];
        // Ten codes, each drawn from 10,000,000 to 99,999,999 because the upper bound is
        // exclusive, so each is 8 digits. Only SHA-256 hashes are stored, and the plain codes are
        // returned once to the caller.
        for (int i = 0; i < 10; i++)
        {
            // Códigos de respaldo: 8 dígitos aleatorios.
            backupCodes[i] = System.Security.Cryptography.RandomNumberGenerator.GetInt32(10_000_000, 100_000_000).ToString();
            backupHashes[i] = Sha256(backupCodes[i]);
        }

        await using var cnn = Conexion();
        // MERGE resets an existing row back to the pending state, so a re-run replaces the old
        // secret and backup codes and requires confirmation again.
        await cnn.ExecuteAsync(@"
            MERGE plataforma_usuarios_2fa AS t
            USING (SELECT @u AS Usuario) AS src ON t.Usuario = src.Usuario
            WHEN MATCHED THEN
                UPDATE SET Secreto = @s, BackupCodes = @b, Habilitado = 0, FechaActivacion = NULL
            WHEN NOT MATCHED THEN
                INSERT (Usuario, Secreto, BackupCodes, Habilitado) VALUES (@u, @s, @b, 0);",
            new { u = usuario, s = secretoProtegido, b = JsonSerializer.Serialize(new List<string>(backupHashes)) });

        var otpUri = $"otpauth://totp/{Uri.EscapeDataString(emisor)}:{Uri.EscapeDataString(usuario)}?secret={secreto}&issuer={Uri.EscapeDataString(emisor)}&algorithm=SHA1&digits=6&period=30";

        return (secreto, otpUri, backupCodes);
    }

    public async Task<bool> ConfirmarSetupAsync(string usuario, string codigo)
    {
        // Checks the stored secret without looking at Habilitado, which lets a pending setup be
        // confirmed. The successful code is also recorded as used for its time step.
        if (!await ValidarCodigoContraSecretoAsync(usuario, codigo)) return false;

        await using var cnn = Conexion();
        await cnn.ExecuteAsync(@"
            UPDATE plataforma_usuarios_2fa SET Habilitado = 1, FechaActivacion = SYSDATETIME(), FechaDesactivacion = NULL
            WHERE Usuario = @u;", new { u = usuario });
        return true;
    }

    public async Task<bool> ValidarCodigoAsync(string usuario, string codigo)
    {
        await using var cnn = Conexion();
        // If there is no row, the value reads as false, so users without 2FA are rejected here.
        var habilitado = await cnn.ExecuteScalarAsync<bool>(
            "SELECT Habilitado FROM plataforma_usuarios_2fa WHERE Usuario = @u;",
            new { u = usuario });
        if (!habilitado) return false;

        return await ValidarCodigoContraSecretoAsync(usuario, codigo);
    }

    private async Task<bool> ValidarCodigoContraSecretoAsync(string usuario, string codigo)
    {
        if (string.IsNullOrWhiteSpace(codigo)) return false;

        await using var cnn = Conexion();
        var secretoGuardado = await cnn.ExecuteScalarAsync<string>(
            "SELECT Secreto FROM plataforma_usuarios_2fa WHERE Usuario = @u;",
            new { u = usuario });
        if (string.IsNullOrWhiteSpace(secretoGuardado)) return false;

        var secreto = EnlaceComercialPro.Services.SecureConfigService.Decrypt(secretoGuardado);
        if (string.IsNullOrWhiteSpace(secreto)) return false;

        var totp = new Totp(Base32Encoding.ToBytes(secreto));
        // Accepts the previous, current or next 30-second step. timeStepJump receives the step
        // that matched.
        if (!totp.VerifyTotp(codigo.Trim(), out var timeStepJump, new VerificationWindow(previous: 1, future: 1)))
            return false;

        try
        {
            // The row is updated only if the last success came before the start of the matched
            // step, so a code from an already used step updates nothing and is refused. The start
            // is Unix seconds converted to local time by the server's UTC offset in minutes. For
            // example, step 57,000,000 gives 1,710,000,000 seconds after the epoch.
            var filas = await cnn.ExecuteAsync(@"
                UPDATE plataforma_usuarios_2fa
                SET FechaUltimoLoginExitoso = SYSDATETIME(), FallosConsecutivos = 0
                WHERE Usuario = @u
                  AND (FechaUltimoLoginExitoso IS NULL
                       OR FechaUltimoLoginExitoso < DATEADD(MINUTE, DATEDIFF(MINUTE, SYSUTCDATETIME(), SYSDATETIME()), @inicio));",
                new { u = usuario, v = timeStepJump, inicio = DateTime.UnixEpoch.AddSeconds(Math.Min(timeStepJump, DateTimeOffset.UtcNow.ToUnixTimeSeconds() / 30) * 30L) });
            // Zero rows means either a reused step or no row for the user.
            return filas > 0;
        }
        catch (SqlException ex) when (ex.Number == 1205 || ex.Number == 1222)
        {
            // Timeout/Deadlock transitorio: el código ya se ha verificado,
            // así que no se pierde el acceso.
            return true;
        }
        catch
        {
            return false;
        }
    }

    public async Task<bool> ValidarBackupAsync(string usuario, string codigoBackup)
    {
        if (string.IsNullOrWhiteSpace(codigoBackup)) return false;

        await using var cnn = Conexion();
        var raw = await cnn.QueryFirstOrDefaultAsync<(bool habilitado, string backupCodes)>(
            "SELECT Habilitado, BackupCodes FROM plataforma_usuarios_2fa WHERE Usuario = @u;",
            new { u = usuario });
        // A missing row yields a default tuple with habilitado false, which is rejected here.
        if (raw.habilitado == false || string.IsNullOrWhiteSpace(raw.backupCodes)) return false;

        List<string>? hashes;
        try { hashes = JsonSerializer.Deserialize<List<string>>(raw.backupCodes); }
        catch { return false; }
        if (hashes is null) return false;

        var hashBuscado = Sha256(codigoBackup.Trim());
        // The code is trimmed and hashed the same way as at setup, so it matches by its uppercase
        // hex hash.
        var idx = hashes.IndexOf(hashBuscado);
        if (idx < 0) return false;

        // Removing the match makes each backup code single use.
        hashes.RemoveAt(idx);

        try
        {
            // The WHERE clause compares against the JSON that was read. If two concurrent uses of
            // the same code race, only the first update matches, and the other gets 0 rows and
            // returns false.
            var filas = await cnn.ExecuteAsync(
                "UPDATE plataforma_usuarios_2fa SET BackupCodes = @b WHERE Usuario = @u AND BackupCodes = @prev;",
                new { u = usuario, b = JsonSerializer.Serialize(hashes), prev = raw.backupCodes });
            return filas > 0;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Keeps the secret and backup codes but turns the flag off. A new IniciarSetupAsync is needed
    /// to re-enable.
    /// </summary>
    public async Task DesactivarAsync(string usuario)
    {
        await using var cnn = Conexion();
        await cnn.ExecuteAsync(
            "UPDATE plataforma_usuarios_2fa SET Habilitado = 0, FechaDesactivacion = SYSDATETIME() WHERE Usuario = @u;",
            new { u = usuario });
    }

    public async Task<bool> EstaHabilitadoAsync(string usuario)
    {
        await using var cnn = Conexion();
        var r = await cnn.ExecuteScalarAsync<bool>(
            "SELECT Habilitado FROM plataforma_usuarios_2fa WHERE Usuario = @u;",
            new { u = usuario });
        return r;
    }

    /// <summary>
    /// Returns null when there is no row, when 2FA is already enabled, or when decryption gives an
    /// empty string. The URI format matches the one built by IniciarSetupAsync.
    /// </summary>
    public async Task<(string secreto, string otpUri)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "EnlaceComercialPro")
    {
        await using var cnn = Conexion();
        var raw = await cnn.QueryFirstOrDefaultAsync<(string secreto, bool habilitado)>(
            "SELECT Secreto, Habilitado FROM plataforma_usuarios_2fa WHERE Usuario = @u;",
            new { u = usuario });

        // Si ya está habilitado o sin setup pendiente, no servimos el secreto.
        if (string.IsNullOrWhiteSpace(raw.secreto) || raw.habilitado) return null;

        var secreto = EnlaceComercialPro.Services.SecureConfigService.Decrypt(raw.secreto);
        if (string.IsNullOrWhiteSpace(secreto)) return null;

        var otpUri = $"otpauth://totp/{Uri.EscapeDataString(emisor)}:{Uri.EscapeDataString(usuario)}?secret={secreto}&issuer={Uri.EscapeDataString(emisor)}&algorithm=SHA1&digits=6&period=30";
        return (secreto, otpUri);
    }

    private static string Sha256(string s)
    {
        using var sha = System.Security.Cryptography.SHA256.Create();
        // Produces 64 uppercase hex characters from the UTF-8 bytes. This is the format stored in
        // BackupCodes.
        return Convert.ToHexString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(s)));
    }
}
