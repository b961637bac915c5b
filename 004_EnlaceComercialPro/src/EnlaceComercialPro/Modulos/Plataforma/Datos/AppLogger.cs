/*
 * Written from its caller (MovilAuthDatos.AuditarAsync): the text written to the audit's address
 * column is trimmed and an IPv4-mapped IPv6 address ("::ffff:10.0.0.5") is given in its IPv4 form.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class AppLogger
{
    public static string FixIp(string? s)
    {
        var t = (s ?? "").Trim();
        return t.StartsWith("::ffff:", StringComparison.OrdinalIgnoreCase) && t.Contains('.') ? t[7..] : t;
    }
}
