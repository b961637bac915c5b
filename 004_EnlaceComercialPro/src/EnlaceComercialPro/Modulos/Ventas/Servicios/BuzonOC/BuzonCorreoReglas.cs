/*
 * Holds pure rules for mailbox settings. One decides whether new settings point at the same
 * destination as the saved ones. The other returns the first validation message, or null when
 * every check passes.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>Reglas puras del buzón (testeables sin SQL/IMAP): identidad del
/// destino al guardar y validación de campos. La contraseña NO entra en la
/// identidad.</summary>
public static class BuzonCorreoReglas
{
    /// <summary>
    /// Host and user are trimmed and compared case-insensitively, with null treated as empty. Port
    /// and SSL must match exactly. Folder and password are ignored, so changing only the folder
    /// keeps the same destination.
    /// </summary>
    public static bool MismoDestino(BuzonCorreoConfig guardada, BuzonCorreoConfig nueva)
        => string.Equals((guardada.Host ?? "").Trim(), (nueva.Host ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
           && guardada.Puerto == nueva.Puerto
           && guardada.Ssl == nueva.Ssl
           && string.Equals((guardada.Usuario ?? "").Trim(), (nueva.Usuario ?? "").Trim(), StringComparison.OrdinalIgnoreCase);

    /// <summary>null si OK; mensaje si inválida. Se exigen host, usuario y
    /// carpeta; la contraseña no se valida aquí.</summary>
    public static string? Validar(BuzonCorreoConfig q)
    {
        // The checks stop at the first failure, so an invalid host hides a bad port. Whitespace,
        // control characters or '/' anywhere in the host reject it.
        if (string.IsNullOrWhiteSpace(q.Host) || q.Host.Length > 100
            || q.Host.Any(ch => char.IsControl(ch) || char.IsWhiteSpace(ch) || ch == '/'))
            return "El servidor de correo no es válido para el tipo de conexión elegido.";
        if (q.Puerto < 1 || q.Puerto > 65535) return "Puerto fuera de rango (1..65535).";
        if (string.IsNullOrWhiteSpace(q.Usuario) || q.Usuario.Length > 100) return "Falta el usuario del correo.";
        if (string.IsNullOrWhiteSpace(q.Carpeta) || q.Carpeta.Length > 200) return "Falta la carpeta a procesar.";
        return null;
    }
}
