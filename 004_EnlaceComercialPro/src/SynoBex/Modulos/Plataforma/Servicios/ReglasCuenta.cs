/*
 * Stateless account rules for the portal sign-in flow: role membership tests, default permissions
 * and landing route, redirect checks after login, the admission rule for users without a
 * commercial company, and one-time password reset tokens. Reset works as a pair:
 * NuevoTokenRestablecer produces the text placed in the link, and HashTokenRestablecer of that
 * same text is the value to keep and match later. TokenVigente then checks the kept expiry.
 * Callers pass in everything, including the clock and the local-URL test, so each rule depends
 * only on its arguments.
 */
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras de la cuenta del portal. No guardan estado y no tocan la base de datos ni el HttpContext.
/// Reciben lo que necesitan como parámetros y devuelven la decisión, así que se pueden probar de forma
/// aislada.
/// </summary>
public static class ReglasCuenta
{
    // Ruta por defecto tras entrar.
    public const string InicioPorOmision         = "/api/SynoBex/inicio";
    /// <summary>
    /// Comma-separated list that PermisosPorOmision returns when a user's own permission text is
    /// null, empty or whitespace.
    /// </summary>
    public const string PermisosPorOmisionValor  = "Dashboard,ResumenFinanciero";

    // Mensajes de error. Se devuelven al usuario como JSON, así que son parte del contrato.
    public const string MensajeCredenciales   = "Usuario o contraseña incorrectos.";
    public const string MensajeObligatorios   = "Usuario y contraseña son obligatorios (mínimo 6 caracteres).";
    public const string MensajeEnlaceInvalido = "El enlace para restablecer la contraseña es inválido o ya expiró (se usa una sola vez y dura 2 horas). Pide uno nuevo en «¿Olvidaste tu contraseña?».";

    // SEGURIDAD, respuesta IDÉNTICA exista o no el correo: enumerar correos no filtra nada.
    public const string RespuestaOlvido = "Si el correo está registrado, en unos minutos recibirás un enlace para crear una contraseña nueva. Revisa también la carpeta de spam.";

    /// <summary>
    /// Two-hour lifetime that MensajeEnlaceInvalido also quotes to the user, so the number and that
    /// text have to change together.
    /// </summary>
    public const int HorasEnlaceReset = 2;

    /// <summary>
    /// Each listed name is compared case-insensitively as a whole string. A null role equals none
    /// of them, so every role test below returns false for null.
    /// </summary>
    private static bool EnLista(string? rol, params string[] roles)
        => roles.Any(r => string.Equals(rol, r, StringComparison.OrdinalIgnoreCase));

    /// <summary>Roles que solo usan la app móvil.</summary>
    public static bool SoloAppMovil(string? rol) => EnLista(rol, "PDV_Cajero", "Repartidor_App");

    public static bool EsAdminAcceso(string? rol) => EnLista(rol, "Administrador", "SuperAdmin", "Admin");

    public static bool EsRolCliente(string? rol) => EnLista(rol, "Cliente", "ClienteProveedor", "Cliente_Proveedor");

    public static bool EsProveedor(string? rol) => EnLista(rol, "Proveedor");

    /// <summary>Devuelve los permisos del usuario. Si vienen vacíos, devuelve los permisos por omisión.</summary>
    public static string PermisosPorOmision(string? permisos)
        => string.IsNullOrWhiteSpace(permisos) ? PermisosPorOmisionValor : permisos;

    /// <summary>Evita un open-redirect. Solo se acepta una ruta que la plataforma considere local
    /// (Url.IsLocalUrl). Con cualquier otra ruta se vuelve al inicio por omisión.</summary>
    public static string DestinoSeguro(string? returnUrl, Func<string, bool> esLocal)
    {
        // Null or empty returnUrl goes straight to the default without calling esLocal, so the
        // callback only ever sees non-empty text.
        if (string.IsNullOrEmpty(returnUrl)) return InicioPorOmision;
        return esLocal(returnUrl) ? returnUrl : InicioPorOmision;
    }

    /// <summary>¿Puede entrar un usuario que no tiene empresa comercial? Solo si cumple todo esto:
    /// no es proveedor ni cliente, es interno, y además es admin o tiene empresas de nómina o de
    /// contabilidad.</summary>
    public static bool SinComercialPermitido(string empresaDestino, string? rol,
        string? esInternoPerfil, string? empresasNomina, string? empresasContab)
    {
        // The checks run in this order and the first decisive one wins. Having a commercial
        // company, being a supplier or client, or lacking the internal mark all refuse, and an
        // admin role then admits. Any non-empty mark, even a space, counts as internal. Example:
        // empresaDestino "", rol "Admin", esInternoPerfil "1" and no payroll or accounting
        // companies gives true. The same user with rol "Contador" gives false unless one of those
        // lists has text.
        if (!string.IsNullOrWhiteSpace(empresaDestino)) return false;                 // ya tiene empresa comercial
        if (EsProveedor(rol) || EsRolCliente(rol)) return false;
        if (string.IsNullOrEmpty(esInternoPerfil)) return false;                       // no es interno
        if (EsAdminAcceso(rol)) return true;
        return !string.IsNullOrWhiteSpace(empresasNomina) || !string.IsNullOrWhiteSpace(empresasContab);
    }

    /// <summary>¿El acceso es de un cliente externo? Un proveedor nunca lo es y un cliente siempre lo es.
    /// Para los demás roles decide el perfil: es externo cuando no está marcado como interno.</summary>
    public static bool EsClienteExterno(string? rol, string? esInternoPerfil)
    {
        // Supplier wins over client. Any other role is external exactly when the profile mark is
        // null or empty.
        if (EsProveedor(rol)) return false;
        if (EsRolCliente(rol)) return true;
        return string.IsNullOrEmpty(esInternoPerfil);
    }

    // ── Restablecer contraseña (solo por correo) ────────────────────────────
    // Token de un solo uso: 32 bytes criptográficos → hex en la URL (una sola pieza, sin caracteres a escapar);
    // en la tabla solo va su SHA256 (si se filtra la base no quedan enlaces válidos).

    public static string NuevoTokenRestablecer() => Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant();

    // SHA256 del token → hex en MAYÚSCULAS.
    public static string HashTokenRestablecer(string? token)
    {
        // A null token is hashed as empty text, so the call does not throw. The exact UTF-8 text
        // is hashed, so the lowercase hex from NuevoTokenRestablecer must arrive unchanged,
        // because an uppercased copy gives a different hash.
        var bytes = SHA256.HashData(Encoding.UTF8.GetBytes(token ?? ""));
        // The result is always 64 uppercase hex characters, so any comparison with a kept hash has
        // to use that same form.
        return Convert.ToHexString(bytes);
    }

    /// <summary>
    /// The comparison is strict, so a token whose expiry equals ahora is already expired, and a
    /// missing expiry is never valid.
    /// </summary>
    public static bool TokenVigente(DateTime? vence, DateTime ahora) =>
        vence.HasValue && vence.Value > ahora;

    // ── Marca temporal ──────────────────────────────────────────────────────
    // Acepta un DateTime (el local se pasa a UTC) o un texto que se pueda leer como fecha. Es vigente si
    // no han pasado más de los minutos dados respecto a la hora UTC actual. Lo que no se puede comparar
    // da false.
    public static bool MarcaVigente(object? valor, int minutos, DateTime ahoraUtc)
    {
        DateTime marca;
        if (valor is DateTime dt)
        {
            // Local values are converted to UTC so they line up with ahoraUtc. Utc and Unspecified
            // kinds are used as they are.
            marca = dt.Kind == DateTimeKind.Local ? dt.ToUniversalTime() : dt;
        }
        else if (valor is not string s
                 || !DateTime.TryParse(s, null, System.Globalization.DateTimeStyles.RoundtripKind, out marca))
        {
            // Null, any other type, or text that cannot be parsed ends here as not valid.
            return false;
        }
        if (marca.Kind == DateTimeKind.Local) marca = marca.ToUniversalTime();
        // Example: with ahoraUtc 12:00 and minutos 15, a marca of 11:50 gives 10 ≤ 15 and is
        // valid, while 11:40 gives 20 and is not. A mark in the future yields negative minutes and
        // so counts as valid.
        return (ahoraUtc - marca).TotalMinutes <= minutos;
    }
}
