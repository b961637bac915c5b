/*
 * Caches factory results per database name in one process-wide dictionary, and each entry has its
 * own expiry. Catalog and metadata callers get fixed key prefixes and default lifetimes, and the
 * Invalidar methods remove entries by exact key, by catalog prefix, by database or all at once.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

public static class CrmCache
{
    private static readonly ConcurrentDictionary<string, Entrada> _c = new();
    public static int TtlMetadataMinutos { get; set; } = 365 * 24 * 60; // 1 año
    public static int TtlCatalogoMinutos { get; set; } = 5;
    private sealed class Entrada { public object? Valor; public DateTime Expira; }
    /// <summary>
    /// A null db falls back to "ECP", so null and "ECP" share keys such as "ECP:cat:x".
    /// </summary>
    private static string Clave(string db, string clave) { return (db ?? "ECP") + ":" + clave; }
    public static async Task<T?> GetOrAddAsync<T>(string db, string clave, int ttlMinutos, Func<Task<T?>> factory)
    {
        // A zero or negative lifetime calls the factory every time and stores nothing.
        if (ttlMinutos <= 0) return await factory();
        var k = Clave(db, clave);
        if (_c.TryGetValue(k, out var ex) && DateTime.UtcNow < ex.Expira && ex.Valor is T v) return v;
        var r = await factory();
        // Null results are never stored, and an expired or differently typed entry is overwritten
        // here.
        if (r != null) _c[k] = new Entrada { Valor = r, Expira = DateTime.UtcNow.AddMinutes(ttlMinutos) };
        return r;
    }
    public static Task<T?> GetOrAddMetadataAsync<T>(string db, string clave, Func<Task<T?>> factory)
    { return GetOrAddAsync(db, "meta:" + clave, TtlMetadataMinutos, factory); }
    public static Task<T?> GetOrAddCatalogoAsync<T>(string db, string clave, Func<Task<T?>> factory)
    { return GetOrAddAsync(db, "cat:" + clave, TtlCatalogoMinutos, factory); }
    public static void Invalidar(string db, string clave) { Entrada? d; _c.TryRemove(Clave(db, "cat:" + clave), out d); _c.TryRemove(Clave(db, "meta:" + clave), out d); _c.TryRemove(Clave(db, clave), out d); }
    public static void InvalidarPrefijoCatalogo(string db, string prefijo)
    {
        var baseK = Clave(db, "cat:" + prefijo);
        foreach (var k in _c.Keys) { if (k.StartsWith(baseK, StringComparison.Ordinal)) { Entrada? d; _c.TryRemove(k, out d); } }
    }
    public static void InvalidarBaseDatos(string db)
    {
        var p = (db ?? "ECP") + ":";
        // Matching "db:" with the colon keeps database "ECP" from clearing the keys of "ECP2".
        foreach (var k in _c.Keys) { if (k.StartsWith(p, StringComparison.Ordinal)) { Entrada? d; _c.TryRemove(k, out d); } }
    }
    public static void InvalidarTodo() { _c.Clear(); }
}
