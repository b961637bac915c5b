// Written from its caller (Soporte's PolizasController mail): text made safe to place in HTML.
namespace EnlaceComercialPro.Filters;

public static class SecurityHelper
{
    public static string SanitizeHtml(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");
}
