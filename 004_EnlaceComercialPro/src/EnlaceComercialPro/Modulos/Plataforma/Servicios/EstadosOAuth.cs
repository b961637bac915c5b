/*
 * Keeps pending login-flow states in one process-wide concurrent dictionary keyed by a random
 * nonce. Nuevo stores a state with a ten-minute expiry and returns its nonce, and Consumir hands
 * it back at most once. Both first sweep out expired entries, so memory is reclaimed only when one
 * of them is called.
 */
using System.Collections.Concurrent;
using System.Security.Cryptography;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class EstadosOAuth
{
    public const int MinutosVida = 10;

    private static readonly ConcurrentDictionary<string, OAuthPendiente> Estados = new();

    private static void LimpiarVencidos(DateTime ahoraUtc)
    {
        foreach (var kv in Estados)
        {
            if (kv.Value.Exp <= ahoraUtc)
            {
                Estados.TryRemove(kv.Key, out _);
            }
        }
    }

    public static string Nuevo(string email, string usuario) =>
        Nuevo(email, usuario, DateTime.UtcNow);

    internal static string Nuevo(string email, string usuario, DateTime ahoraUtc)
    {
        LimpiarVencidos(ahoraUtc);
        // 32 random bytes become a 64-character uppercase hex key.
        var nonce = Convert.ToHexString(RandomNumberGenerator.GetBytes(32));
        // Null email or user is stored as an empty string.
        Estados[nonce] = new OAuthPendiente(email ?? "", usuario ?? "", ahoraUtc.AddMinutes(MinutosVida));
        return nonce;
    }

    public static OAuthPendiente? Consumir(string nonce) =>
        Consumir(nonce, DateTime.UtcNow);

    internal static OAuthPendiente? Consumir(string nonce, DateTime ahoraUtc)
    {
        LimpiarVencidos(ahoraUtc);
        if (string.IsNullOrWhiteSpace(nonce))
        {
            return null;
        }
        // Removing the entry makes a nonce single-use, so a repeated or concurrent second call
        // gets null.
        if (!Estados.TryRemove(nonce, out var st))
        {
            return null;
        }
        return st.Exp > ahoraUtc ? st : null;
    }
}
