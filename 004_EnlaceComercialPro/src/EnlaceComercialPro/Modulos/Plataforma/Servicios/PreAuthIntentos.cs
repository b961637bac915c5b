/*
 * Wrong second-factor codes per pre-authenticated user name, kept in memory, written from its
 * callers (the forced TOTP enrolment carried into AccountTotpController): Registrar counts one more
 * and answers the count, Limpiar forgets the name. The caller blocks the account at five.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PreAuthIntentos
{
    private static readonly ConcurrentDictionary<string, int> Intentos = new(StringComparer.OrdinalIgnoreCase);

    public static int Registrar(string usuario) => Intentos.AddOrUpdate(usuario ?? "", 1, (_, n) => n + 1);

    public static void Limpiar(string usuario) => Intentos.TryRemove(usuario ?? "", out _);
}
