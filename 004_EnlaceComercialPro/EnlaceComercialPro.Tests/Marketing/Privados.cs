/*
 * Invokes a static method by name, public or not, for tests.
 */
using System.Reflection;

namespace EnlaceComercialPro.Tests.Marketing;

/// <summary>Calls the module's private static helpers by name.</summary>
internal static class Privados
{
    /// <summary>
    /// Throws MissingMethodException when no static method has that name; the null target works
    /// because only static methods are searched.
    /// </summary>
    public static T Llamar<T>(Type tipo, string metodo, params object?[] args)
    {
        var m = tipo.GetMethod(metodo, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public)
            ?? throw new MissingMethodException(tipo.Name, metodo);
        return (T)m.Invoke(null, args)!;
    }
}
