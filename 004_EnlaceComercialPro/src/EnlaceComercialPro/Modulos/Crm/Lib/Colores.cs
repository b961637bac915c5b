using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Crm.Lib;

/// <summary>Colour values the CRM stores for pages and calendars (written from BookingController): #RGB or #RRGGBB.</summary>
public static class Colores
{
    private static readonly Regex Hex = new("^#([0-9a-fA-F]{3}|[0-9a-fA-F]{6})$", RegexOptions.Compiled);

    public static bool esValido(string? color) => !string.IsNullOrWhiteSpace(color) && Hex.IsMatch(color.Trim());
}
