/*
 * Keeps short-lived sign-in verification codes in process memory and counts failed attempts both
 * per code and per account. All state is static and shared across threads, so it lives in
 * concurrent dictionaries.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Threading;

/// <summary>
/// Códigos de verificación de inicio de sesión pendientes, con vigencia
/// limitada y tope de intentos fallidos por código y por cuenta.
/// </summary>
internal static class NoncesLoginPendientes
{
    private static readonly ConcurrentDictionary<string, NoncePendiente> PorNonce =
        new ConcurrentDictionary<string, NoncePendiente>(StringComparer.Ordinal);

    /// <summary>
    /// Ignores case so that spellings of one account that differ only in case share a single
    /// failure window, matching the user comparison in Validar.
    /// </summary>
    private static readonly ConcurrentDictionary<string, FallosCuenta> FallosPorUsuario =
        new ConcurrentDictionary<string, FallosCuenta>(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Defaults are a 15-minute account window, a 5-minute code lifetime and 5 failures. The
    /// setters apply to every caller, and a new lifetime affects only codes issued afterwards.
    /// </summary>
    private static int _minutosVentanaCuenta = 15;
    private static int _minutosVida = 5;
    private static int _maxFallos = 5;

    public static int MinutosVentanaCuenta
    {
        get { return _minutosVentanaCuenta; }
        set { _minutosVentanaCuenta = value; }
    }

    public static int MinutosVida
    {
        get { return _minutosVida; }
        set { _minutosVida = value; }
    }

    public static int MaxFallos
    {
        get { return _maxFallos; }
        set { _maxFallos = value; }
    }

    public static string Emitir(string usuario)
    {
        Purgar();
        string nonce = Convert.ToHexString(RandomNumberGenerator.GetBytes(32));
        PorNonce[nonce] = new NoncePendiente
        {
            Usuario = usuario ?? "",
            Expira = DateTime.UtcNow.AddMinutes(MinutosVida),
        };
        return nonce;
    }

    public static bool Validar(string nonce, string usuario)
    {
        if (string.IsNullOrEmpty(nonce) || !PorNonce.TryGetValue(nonce, out var pendiente))
        {
            return false;
        }

        // An expired code is removed when it is checked. A successful check leaves the code stored
        // until Descartar or the failure limit removes it.
        if (DateTime.UtcNow > pendiente.Expira)
        {
            PorNonce.TryRemove(nonce, out _);
            return false;
        }

        return string.Equals(pendiente.Usuario, usuario ?? "", StringComparison.OrdinalIgnoreCase);
    }

    public static int RegistrarFallo(string nonce)
    {
        if (string.IsNullOrEmpty(nonce) || !PorNonce.TryGetValue(nonce, out var pendiente))
        {
            // An unknown or already removed code reports int.MaxValue, so any comparison with a
            // limit treats it as used up.
            return int.MaxValue;
        }

        int fallosNonce = Interlocked.Increment(ref pendiente.Fallos);
        int fallosCuenta = ContarFalloCuenta(pendiente.Usuario);
        // With MaxFallos 5, the second wrong answer on a fresh code gives 2. If the account
        // already failed four times in its window, the account count becomes 5, so 5 is returned
        // and the code is removed.
        int fallos = Math.Max(fallosNonce, fallosCuenta);
        if (fallos >= MaxFallos)
        {
            PorNonce.TryRemove(nonce, out _);
        }

        return fallos;
    }

    private static int ContarFalloCuenta(string usuario)
    {
        if (string.IsNullOrEmpty(usuario))
        {
            return 0;
        }

        DateTime ahora = DateTime.UtcNow;
        // The window starts at the first failure and does not slide: failures at minutes 0 and 10
        // give 2, and a failure at minute 16 starts over at 1 with a new start time. New objects
        // are built rather than changing the old one, so a rerun of the delegate under contention
        // leaves nothing half-updated.
        return FallosPorUsuario.AddOrUpdate(
            usuario,
            _ => new FallosCuenta { Fallos = 1, Inicio = ahora },
            (_, previo) => (ahora - previo.Inicio).TotalMinutes > MinutosVentanaCuenta
                ? new FallosCuenta { Fallos = 1, Inicio = ahora }
                : new FallosCuenta { Fallos = previo.Fallos + 1, Inicio = previo.Inicio }).Fallos;
    }

    public static void LimpiarFallosCuenta(string usuario)
    {
        if (!string.IsNullOrEmpty(usuario))
        {
            FallosPorUsuario.TryRemove(usuario, out _);
        }
    }

    public static void Descartar(string nonce)
    {
        if (!string.IsNullOrEmpty(nonce))
        {
            PorNonce.TryRemove(nonce, out _);
        }
    }

    private static void Purgar()
    {
        // Below 1000 stored codes nothing is purged, so expired entries stay until Validar,
        // RegistrarFallo or Descartar removes them.
        if (PorNonce.Count < 1000)
        {
            return;
        }

        DateTime ahora = DateTime.UtcNow;
        foreach (KeyValuePair<string, NoncePendiente> par in PorNonce)
        {
            if (ahora > par.Value.Expira)
            {
                PorNonce.TryRemove(par.Key, out _);
            }
        }

        foreach (KeyValuePair<string, FallosCuenta> par in FallosPorUsuario)
        {
            if ((ahora - par.Value.Inicio).TotalMinutes > MinutosVentanaCuenta)
            {
                FallosPorUsuario.TryRemove(par.Key, out _);
            }
        }
    }

    private sealed class NoncePendiente
    {
        public DateTime Expira;
        /// <summary>
        /// Declared as a field so that Interlocked.Increment can take it by reference.
        /// </summary>
        public int Fallos;
        public string Usuario = "";
    }

    private sealed class FallosCuenta
    {
        public int Fallos;
        public DateTime Inicio;
    }
}
