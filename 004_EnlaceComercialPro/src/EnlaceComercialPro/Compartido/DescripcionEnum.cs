/*
 * The Description text of an enum value (RolValor), or its name when it carries none. Written from
 * its callers.
 */
using System.ComponentModel;
using System.Reflection;

namespace EnlaceComercialPro;

public static class DescripcionEnum
{
    public static string GetDescription(this Enum valor)
        => valor.GetType().GetField(valor.ToString())?.GetCustomAttribute<DescriptionAttribute>()?.Description ?? valor.ToString();
}
