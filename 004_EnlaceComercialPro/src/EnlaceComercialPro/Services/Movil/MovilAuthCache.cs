/*
 * Keeps validated token claims in a process-wide static map keyed by token hash, with each entry
 * living 300 seconds from Set. TryGet drops expired entries only when they are read. Invalidation
 * scans every entry for a device or user id. A separate per-device map of last-write times lets
 * ShouldUpdateLastUse approve at most one write every two minutes.
 */
using System.Collections.Concurrent;
using System.Security.Claims;

namespace EnlaceComercialPro.Services.Movil;

/// <summary>
/// Cache in-memory de tokens móviles validados, indexada por el hash del token.
/// </summary>
public static class MovilAuthCache
{
    /// <summary>
    /// Entries also carry device and user ids, so invalidation can find them without knowing the
    /// hash.
    /// </summary>
    private static readonly ConcurrentDictionary<string, CachedAuth> _cache = new();
    private static readonly ConcurrentDictionary<int, DateTime> _lastUseThrottle = new();

    internal static bool TryGet(string hash, out List<Claim> claims)
    {
        claims = null;
        if (!_cache.TryGetValue(hash, out var entry))
            return false;
        // Expired entries are removed here on read, not by any timer.
        if (entry.Expira <= DateTime.Now)
        {
            _cache.TryRemove(hash, out _);
            return false;
        }
        claims = entry.Claims;
        return true;
    }

    internal static void Set(string hash, int dispositivoId, int idUsuario, List<Claim> claims)
    {
        // Past 2,500 entries the whole cache is emptied, so every token falls back to a full
        // check; lifetime is fixed, never extended on reads.
        if (_cache.Count > 2_500) // techo defensivo
            _cache.Clear();
        _cache[hash] = new CachedAuth(dispositivoId, idUsuario, claims, DateTime.Now.AddSeconds(300));
    }

    /// <summary>Invalida todos los tokens cacheados de un dispositivo.</summary>
    public static void InvalidarDispositivo(int dispositivoId)
    {
        // Matches are copied to a list first, then removed one by one.
        foreach (var kvp in _cache.Where(k => k.Value.DispositivoId == dispositivoId).ToList())
            _cache.TryRemove(kvp.Key, out _);
    }

    /// <summary>Invalida todos los tokens cacheados de un usuario.</summary>
    public static void InvalidarUsuario(int idUsuario)
    {
        foreach (var kvp in _cache.Where(k => k.Value.IdUsuario == idUsuario).ToList())
            _cache.TryRemove(kvp.Key, out _);
    }

    /// <summary>True si debería escribirse a BD LastUse (throttle por dispositivo).</summary>
    internal static bool ShouldUpdateLastUse(int dispositivoId)
    {
        var now = DateTime.Now;
        // Example: last approved at 10:00:00, a call at 10:01:59 returns false; at 10:02:00 it
        // returns true and the stamp moves.
        if (_lastUseThrottle.TryGetValue(dispositivoId, out var last) && (now - last).TotalMinutes < 2)
            return false;
        _lastUseThrottle[dispositivoId] = now;
        return true;
    }

    private sealed record CachedAuth(int DispositivoId, int IdUsuario, List<Claim> Claims, DateTime Expira);
}
