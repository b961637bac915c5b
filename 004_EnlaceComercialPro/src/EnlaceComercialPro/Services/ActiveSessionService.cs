/*
 * Tracks signed-in sessions in two concurrent maps keyed by session token: one holds the live
 * session record, the other holds expelled tokens with a reason byte. Login and request validation
 * both store a record, and storing one for a user moves that user's other tokens from the live map
 * into the expelled map as superseded. Admin kicks move tokens the same way with reason 0, while
 * logout removes a token from both maps. A token is therefore live, expelled or unknown, and an
 * unknown token seen on a request is registered again as live.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Mantiene en memoria las sesiones activas de la aplicación.
/// Thread-safe mediante ConcurrentDictionary.
/// </summary>
public class ActiveSessionService
{
    // Usuario → SesionActiva
    private readonly ConcurrentDictionary<string, SesionActiva> _sesiones = new();

    // Token → motivo de expulsión (0=admin, 2=supersedida)
    private readonly ConcurrentDictionary<string, byte> _kicked = new();

    /// <summary>
    /// Registra un nuevo login y genera un SessionToken único.
    /// El SessionToken se guarda en la cookie de auth para identificar esta sesión específica.
    /// </summary>
    public string RegistrarLogin(string usuario, string nombreCompleto, string rol, string ip)
    {
        // The "N" format gives 32 hex digits with no hyphens or braces.
        var sessionToken = Guid.NewGuid().ToString("N");
        RegistrarSesion(sessionToken, usuario, nombreCompleto, rol, ip);
        return sessionToken;
    }

    /// <summary>
    /// Registra una sesión con un token ya emitido en la cookie.
    /// </summary>
    public void RegistrarSesion(string token, string usuario, string nombreCompleto, string rol, string ip)
    {
        // An empty token is ignored: nothing is stored and no other session is superseded.
        if (string.IsNullOrEmpty(token)) return;

        // Eliminar cualquier sesión previa con el mismo usuario y marcarla como
        // supersedida, para que el middleware la muestre como tal.
        foreach (var kv in _sesiones.Where(kv =>
            kv.Value.Usuario.Equals(usuario, StringComparison.OrdinalIgnoreCase)).ToList())
        {
            // Registering the same token again only refreshes its record below; without this check
            // a repeated call would mark the current session as superseded.
            if (!string.Equals(kv.Key, token, StringComparison.Ordinal))
            {
                // The mark is written before removal so that a request arriving between the two
                // steps sees the token as superseded, not unknown, which would otherwise
                // re-register it.
                _kicked[kv.Key] = 2; // supersedida por relogin: middleware lo mostrará como KICKED
                _sesiones.TryRemove(kv.Key, out _);
            }
        }

        // The indexer overwrites an existing entry, so a repeated token gets fresh Desde and
        // UltimaActividad values.
        _sesiones[token] = new SesionActiva
        {
            Usuario       = usuario,
            NombreCompleto = nombreCompleto,
            Rol           = rol,
            IP            = ip,
            SessionToken  = token,
            Desde         = DateTime.Now,
            UltimaActividad = DateTime.Now
        };
    }

    /// <summary>
    /// Valida el token del request actual o auto-registra la sesión.
    ///
    /// Retorna:
    ///   0 — sesión válida y activa
    ///   1 — admin expulsó esta sesión: redirigir al login
    ///   2 — se abrió una sesión más nueva: mostrar info, no redirigir
    ///
    /// Si el token no existe en memoria (caso normal tras recycle),
    /// se registra como sesión nueva.
    /// </summary>
    public int ValidarORegistrarToken(
        string usuario, string sessionToken,
        string nombreCompleto, string rol, string ip)
    {
        // A request without a token is reported as valid and nothing is registered.
        if (string.IsNullOrEmpty(sessionToken)) return 0;

        // ¿Kicada o supersedida?
        if (_kicked.TryGetValue(sessionToken, out byte kickReason))
        {
            // A stored 0 (admin kick) becomes result 1, and a stored 2 passes through as 2. The
            // mark stays until RegistrarLogout, RegistrarLogoutPorUsuario or ClearKick, so every
            // later request with this token gets the same answer.
            return kickReason == 0 ? 1 : kickReason; // 1=Kickada, 2=Supreida
        }

        // ¿Ya registrada? Actualizar actividad
        if (_sesiones.TryGetValue(sessionToken, out var info))
        {
            // The record is the shared instance, so the new time is visible to GetSesionesActivas
            // without storing it again.
            info.UltimaActividad = DateTime.Now;
            return 0; // OK
        }

        // Sesión válida pero no registrada en memoria: caso normal tras recycle del
        // pool de IIS (la cookie persiste pero el ConcurrentDictionary se vacía).
        _sesiones[sessionToken] = new SesionActiva
        {
            Usuario        = usuario,
            NombreCompleto = nombreCompleto,
            Rol            = rol,
            IP             = ip,
            SessionToken   = sessionToken,
            Desde          = DateTime.Now,
            UltimaActividad = DateTime.Now
        };
        // Unlike RegistrarSesion, this path leaves the user's other live tokens in place, so one
        // user can have several entries.
        return 0; // OK
    }

    /// <summary>
    /// The token is removed from both maps, so a later request carrying it is unknown and
    /// ValidarORegistrarToken registers it again.
    /// </summary>
    public void RegistrarLogout(string sessionToken)
    {
        _sesiones.TryRemove(sessionToken, out _);
        _kicked.TryRemove(sessionToken, out _); // limpiar kicked también
    }

    /// <summary>
    /// Elimina TODAS las sesiones activas de un usuario (por nombre de usuario).
    /// </summary>
    public void RegistrarLogoutPorUsuario(string usuario)
    {
        // Matching ignores case, and the keys are copied to a list first so removal does not run
        // while the dictionary is being enumerated.
        var paraEliminar = _sesiones
            .Where(kv => kv.Value.Usuario.Equals(usuario, StringComparison.OrdinalIgnoreCase))
            .Select(kv => kv.Key)
            .ToList();

        foreach (var token in paraEliminar)
        {
            _sesiones.TryRemove(token, out _);
            // Unlike KickUser, no expulsion mark is left, so these tokens become unknown.
            _kicked.TryRemove(token, out _);
        }
    }

    /// <summary>
    /// Unknown tokens are ignored; this method never registers a session.
    /// </summary>
    public void ActualizarActividad(string sessionToken)
    {
        if (_sesiones.TryGetValue(sessionToken, out var info))
            info.UltimaActividad = DateTime.Now;
    }

    /// <summary>
    /// Returns a new list sorted by full name, but its elements are the live records.
    /// </summary>
    /// <summary>User name and session token ("SessionToken" claim) of a signed-in principal.</summary>
    public static (string? Usuario, string? Token) LeerContexto(System.Security.Claims.ClaimsPrincipal user)
        => (user?.Identity?.Name, user?.FindFirst("SessionToken")?.Value);

    public IReadOnlyList<SesionActiva> GetSesionesActivas() =>
        _sesiones.Values.OrderBy(s => s.NombreCompleto).ToList();

    public int Count => _sesiones.Count;

    /// <summary>Expulsa todas las sesiones activas de un usuario por nombre de usuario exacto.</summary>
    public void KickUser(string usuario)
    {
        // Only live tokens are found; tokens already superseded or kicked keep their existing
        // reason.
        var tokensAKickar = _sesiones
            .Where(kv => kv.Value.Usuario.Equals(usuario, StringComparison.OrdinalIgnoreCase))
            .Select(kv => kv.Key)
            .ToList();

        foreach (var token in tokensAKickar)
        {
            // Reason 0 is stored, which ValidarORegistrarToken reports as 1.
            _kicked[token] = 0; // kicada por admin: 1=Kickada
            _sesiones.TryRemove(token, out _);
        }
    }

    /// <summary>Expulsa una sesión específica por su SessionToken.</summary>
    public void KickToken(string sessionToken)
    {
        // The mark is written even when the token is not live, so a token can be expelled before
        // it is ever registered.
        _kicked[sessionToken] = 0; // kicada por admin explícitamente: reason=0
        _sesiones.TryRemove(sessionToken, out _);
    }

    /// <summary>Siempre retorna false; la expulsión se verifica por token.</summary>
    public bool IsKicked(string usuario) => false;

    /// <summary>Verifica si un token específico está expulsado.</summary>
    public bool IsTokenKicked(string sessionToken) => _kicked.ContainsKey(sessionToken);

    /// <summary>Limpia la marca de expulsión para un token (se asigna nuevo token al hacer login).</summary>
    public void ClearKick(string sessionToken) => _kicked.TryRemove(sessionToken, out _);

    /// <summary>
    /// Retorna el SHA256 hex del token (para mostrar como "ID de sesión" en la UI sin exponer
    /// el token raw).
    /// </summary>
    public static string HashToken(string sessionToken) =>
        System.Convert.ToHexString(
            System.Security.Cryptography.SHA256.HashData(
                System.Text.Encoding.UTF8.GetBytes(sessionToken ?? string.Empty)));

    /// <summary>
    /// Expulsa una sesión específica por el hash SHA256 hex de su token (lo que se
    /// muestra al usuario en la tarjeta como "ID"). Busca el token raw entre las
    /// sesiones registradas y lo kickea.
    /// </summary>
    public void KickTokenByHash(string tokenHash)
    {
        if (string.IsNullOrWhiteSpace(tokenHash)) return;
        // Each live key is hashed until one matches, so the cost grows with the session count. The
        // comparison ignores case because Convert.ToHexString emits uppercase hex.
        var tokenRaw = _sesiones.Keys.FirstOrDefault(t =>
            HashToken(t).Equals(tokenHash, StringComparison.OrdinalIgnoreCase));
        if (tokenRaw != null) KickToken(tokenRaw);
    }

    /// <summary>
    /// Resuelve el nombre de usuario de la sesión activa cuyo hash SHA256 coincide.
    /// Retorna null si no se encuentra.
    /// </summary>
    public string? ResolverUsuarioPorHash(string tokenHash)
    {
        if (string.IsNullOrWhiteSpace(tokenHash)) return null;
        // When nothing matches, FirstOrDefault yields a default KeyValuePair whose Value is null,
        // and the ?. operator turns that into null.
        return _sesiones
            .FirstOrDefault(x => HashToken(x.Key).Equals(tokenHash, StringComparison.OrdinalIgnoreCase))
            .Value?.Usuario;
    }
}

/// <summary>
/// Holds one session's data; the service changes UltimaActividad on the stored instance in place.
/// </summary>
public class SesionActiva
{
    public string   Usuario         { get; set; } = string.Empty;
    public string   NombreCompleto  { get; set; } = string.Empty;
    public string   Rol             { get; set; } = string.Empty;
    public string   IP              { get; set; } = string.Empty;
    public string   SessionToken    { get; set; } = string.Empty;
    public DateTime Desde           { get; set; }
    public DateTime UltimaActividad { get; set; }
    /// <summary>
    /// The cast truncates toward zero, so 90 seconds idle gives 1.
    /// </summary>
    public int MinutosInactivo => (int)(DateTime.Now - UltimaActividad).TotalMinutes;
}
