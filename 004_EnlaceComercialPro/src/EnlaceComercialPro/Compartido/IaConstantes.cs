/*
 * The AI provider names IaModelos compares against (case-insensitively), the same names the
 * provider setting takes (ReglasNucleoPlataforma.ProveedorIa). Written from the callers.
 */
namespace EnlaceComercialPro.Services;

public static class IaConstantes
{
    public const string Proveedor_Groq = "groq";
    public const string Proveedor_Gemini = "gemini";
    public const string Proveedor_Claude = "claude";
}
