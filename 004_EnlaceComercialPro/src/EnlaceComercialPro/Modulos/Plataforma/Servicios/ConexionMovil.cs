/*
 * Keeps a process-wide, in-memory table of random one-time codes with expiry times: Emitir creates
 * them and Leer looks them up. The other helpers clean a user name, accept only absolute HTTPS
 * non-loopback addresses, build an Android intent link and render text as a base64 PNG QR code.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ConexionMovil
{
    public const string Esquema = "enlacecomercialpro";
    public const string Paquete = "com.enlacecomercialpro.ventas";

    public sealed record Codigo(DateTime Vence, string? Usuario, string? Apk);
    private static readonly ConcurrentDictionary<string, Codigo> codigos = new();
    public static string Emitir(string usuario, string apkTicket, int minutos = 1440)
    {
        // Expired codes are purged only here, when a new code is issued.
        foreach (var k in codigos.Where(k => k.Value.Vence <= DateTime.UtcNow).ToList()) codigos.TryRemove(k.Key, out _);
        // Past 2048 live codes, every outstanding code is dropped at once.
        if (codigos.Count > 2048) codigos.Clear();
        // 16 random bytes give 32 lowercase hex characters, the only length Leer accepts.
        var codigo = Convert.ToHexString(System.Security.Cryptography.RandomNumberGenerator.GetBytes(16)).ToLowerInvariant();
        // Lifetime is clamped to 1–10080 minutes, so 0 becomes 1 and 20000 becomes 10080.
        codigos[codigo] = new Codigo(DateTime.UtcNow.AddMinutes(Math.Clamp(minutos, 1, 10080)), Limpiar(usuario), apkTicket);
        return codigo;
    }

    /// <summary>
    /// Expired entries read as null but stay stored until the next Emitir.
    /// </summary>
    public static Codigo? Leer(string codigo)
        => string.IsNullOrEmpty(codigo) || codigo.Length != 32 || !codigos.TryGetValue(codigo, out var v) || v.Vence <= DateTime.UtcNow ? null : v;

    public static string? Limpiar(string? usuario)
    {
        var limpio = new string((usuario ?? "").Trim().Where(ch => !char.IsControl(ch)).ToArray());
        // Trimmed, control-free text is cut to 120 characters, and an empty result becomes null.
        return limpio.Length == 0 ? null : limpio[..Math.Min(120, limpio.Length)];
    }

    public static bool EsPublica(string? baseUrl)
    {
        if (!Uri.TryCreate(baseUrl, UriKind.Absolute, out var u) || u.Scheme != Uri.UriSchemeHttps) return false;
        return !u.IsLoopback && !u.Host.Equals("*", StringComparison.OrdinalIgnoreCase);
    }

    public static string EnlaceApp(string servidor, string? usuario, string? paginaSiNoEsta)
    {
        // The user is appended as an escaped "?user=", so it stays inside the server parameter.
        var destino = Paquete + "/" + Uri.EscapeDataString(servidor)
            + (string.IsNullOrEmpty(usuario) ? "" : "%3Fuser%3D" + Uri.EscapeDataString(usuario));
        return $"intent://connect?server={destino}#Intent;scheme={Esquema};"
            + $"package={Paquete};"
            + (paginaSiNoEsta is null ? "" : $"S.browser_fallback_url={Uri.EscapeDataString(paginaSiNoEsta)};")
            + "end";
    }

    public static string QrPngBase64(string texto)
    {
        using var gen = new QRCoder.QRCodeGenerator();
        using var datos = gen.CreateQrCode(texto, QRCoder.QRCodeGenerator.ECCLevel.M);
        using var png = new QRCoder.PngByteQRCode(datos);
        // Error correction M, with 8 pixels per QR module.
        return Convert.ToBase64String(png.GetGraphic(8));
    }
}
