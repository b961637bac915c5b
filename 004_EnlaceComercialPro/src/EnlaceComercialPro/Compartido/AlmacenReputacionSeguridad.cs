/*
 * The in-memory reputation store of ISecurityReputationStore, registered by the platform core and
 * read by the security watchdog (SeguridadController). Written from the interface and its callers:
 * points add up per key inside a window; reaching the threshold bans the key for the cooldown.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Shield;

/// <summary>
/// Keeps per-key reputation in memory, with keys compared case-insensitively: Registrar locks a
/// key's entry, restarts its window when it has run out, adds the points and, once the total
/// reaches the threshold, calls Banear. EstaBaneado honours a ban only until its expiry, Top ranks
/// keys by points and then by latest hit, and DebeLoguearBloqueo lets at most one block log per key
/// through each interval.
/// </summary>
public sealed class AlmacenReputacionSeguridad : ISecurityReputationStore
{
    private sealed class Entrada
    {
        public int Puntos;
        public DateTime InicioVentana;
        public string Senal = "";
        public DateTime Ultima;
    }

    private readonly ConcurrentDictionary<string, Entrada> _entradas = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, DateTime> _baneos = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, DateTime> _ultimoLog = new(StringComparer.OrdinalIgnoreCase);

    public (int, bool) Registrar(string key, int puntos, string senal, int ventanaSeg, int umbral, int cooldownSeg)
    {
        var ahora = DateTime.UtcNow;
        var e = _entradas.GetOrAdd(key, _ => new Entrada { InicioVentana = ahora });
        lock (e)
        {
            // With ventanaSeg 60 and a window begun 61 seconds ago, the points restart at zero
            // before the new ones are added.
            if ((ahora - e.InicioVentana).TotalSeconds > ventanaSeg)
            {
                e.Puntos = 0;
                e.InicioVentana = ahora;
            }
            e.Puntos += puntos;
            e.Senal = senal;
            e.Ultima = ahora;
            // With umbral 10, a total of 8 plus 3 gives 11 and a ban; each later hit still at or
            // above the threshold renews the cooldown.
            bool banear = e.Puntos >= umbral;
            if (banear) Banear(key, cooldownSeg);
            return (e.Puntos, banear);
        }
    }

    public IReadOnlyList<(string Ip, int Violaciones, string UltimaRegla, DateTime UltimaVez)> Top(int n) =>
        _entradas.Select(kv => (kv.Key, kv.Value.Puntos, kv.Value.Senal, kv.Value.Ultima))
            .OrderByDescending(r => r.Puntos).ThenByDescending(r => r.Ultima)
            .Take(Math.Max(n, 0)).ToList();

    public bool EstaBaneado(string key) =>
        _baneos.TryGetValue(key, out var hasta) && hasta > DateTime.UtcNow;

    /// <summary>
    /// Replaces any earlier expiry, so a shorter cooldown can cut an existing ban short.
    /// </summary>
    public void Banear(string key, int segundos) =>
        _baneos[key] = DateTime.UtcNow.AddSeconds(segundos);

    public bool DebeLoguearBloqueo(string key, int minSeg)
    {
        var ahora = DateTime.UtcNow;
        // A key's first call compares against DateTime.MinValue, so it always returns true.
        var previo = _ultimoLog.GetOrAdd(key, DateTime.MinValue);
        if ((ahora - previo).TotalSeconds < minSeg) return false;
        _ultimoLog[key] = ahora;
        return true;
    }
}
