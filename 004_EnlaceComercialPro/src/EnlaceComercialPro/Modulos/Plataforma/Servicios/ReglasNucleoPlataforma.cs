/*
 * Maps a configuration value case-insensitively to Groq, Gemini or Claude, with null or any
 * unknown value giving Groq. It also gives the identity cache seconds, which are 600 when unset.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglasNucleoPlataforma
{
    public enum Ia { Groq, Gemini, Claude }

    public static Ia ProveedorIa(string? valor)
    {
        var p = valor ?? "groq";
        if (p.Equals("gemini", StringComparison.OrdinalIgnoreCase)) return Ia.Gemini;
        if (p.Equals("claude", StringComparison.OrdinalIgnoreCase)) return Ia.Claude;
        return Ia.Groq;
    }

    public static int SegundosCacheIdentidad(int? configurado) => configurado ?? 600;
}
