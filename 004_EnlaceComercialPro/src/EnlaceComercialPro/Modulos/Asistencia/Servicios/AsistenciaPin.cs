/*
 * Validates, generates and hashes attendance PINs. Nuevo draws random PINs until Obvio rejects
 * none of its patterns. Hash keys an HMAC-SHA256 with the per-user salt that SalAsync reads or
 * creates for the user identified by the SQL session context.
 */
using System.Security.Cryptography;
using System.Text;
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// PIN de 6 dígitos del trabajador para marcar asistencia, con sal por
/// usuario y HMAC. La sal se genera al vuelo si el usuario aún no tiene.
/// </summary>
public static class AsistenciaPin
{
    public const int Largo = 6;
    public const int MaxFallos = 5;
    public static readonly TimeSpan Bloqueo = TimeSpan.FromMinutes(15);

    /// <summary>
    /// char.IsAsciiDigit accepts only '0' through '9', so other Unicode digits fail even at the
    /// right length.
    /// </summary>
    public static bool Valido(string? pin) =>
        pin is not null && pin.Length == Largo && pin.All(char.IsAsciiDigit);

    /// <summary>PIN fácil u obvio que se rechaza al definir: repetidos
    /// (999999), secuencias ascendentes/descendentes (123456, 654321).
    /// Se comprueba sobre el largo real del PIN.</summary>
    public static bool Obvio(string p)
    {
        // All three flags start true, and any pair of characters that breaks a pattern clears its
        // flag, so a PIN of zero or one character stays obvious. For 123456 each character code is
        // the previous one plus one, so ascendente survives.
        var (repetido, ascendente, descendente) = (true, true, true);
        for (var i = 1; i < p.Length; i++)
        {
            if (p[i] != p[0]) repetido = false;
            if (p[i] != p[i - 1] + 1) ascendente = false;
            if (p[i] != p[i - 1] - 1) descendente = false;
        }
        return repetido || ascendente || descendente;
    }

    /// <summary>PIN de 6 dígitos criptográficamente aleatorio (0..999999)
    /// que no sea obvio.</summary>
    public static string Nuevo()
    {
        string pin;
        do
        {
            // The custom format pads to Largo digits, so 42 becomes 000042.
            pin = RandomNumberGenerator.GetInt32(0, 1_000_000)
                .ToString(new string('0', Largo));
        } while (Obvio(pin));
        return pin;
    }

    public static string Hash(string sal, string pin)
    {
        // The Base64 salt is decoded into the HMAC key, and the result is 64 lowercase hex
        // characters.
        using var h = new HMACSHA256(Convert.FromBase64String(sal));
        return Convert.ToHexString(h.ComputeHash(Encoding.UTF8.GetBytes(pin)))
            .ToLowerInvariant();
    }

    /// <summary>Devuelve la sal del usuario, generándola y persistiéndola si
    /// no existe (migración transparente de PINs ya definidos sin sal).</summary>
    public static async Task<string> SalAsync(IDbConnection db,
        IDbTransaction? tx = null)
    {
        var actual = await db.ExecuteScalarAsync<string>("""
            SELECT SalPin FROM dbo.Usuarios
            WHERE Id = TRY_CAST(SESSION_CONTEXT(N'EnlaceUserId') AS INT)
            """, transaction: tx);
        if (!string.IsNullOrEmpty(actual)) return actual;
        var nueva = Convert.ToBase64String(
            RandomNumberGenerator.GetBytes(16));
        // The SalPin IS NULL guard leaves untouched a salt that another caller wrote in the
        // meantime, and the re-read below returns whichever value was stored.
        await db.ExecuteAsync("""
            UPDATE dbo.Usuarios SET SalPin = @v
            WHERE Id = TRY_CAST(SESSION_CONTEXT(N'EnlaceUserId') AS INT)
              AND SalPin IS NULL
            """, new { v = nueva }, tx);
        return await db.ExecuteScalarAsync<string>("""
            SELECT SalPin FROM dbo.Usuarios
            WHERE Id = TRY_CAST(SESSION_CONTEXT(N'EnlaceUserId') AS INT)
            """, transaction: tx);
    }
}
