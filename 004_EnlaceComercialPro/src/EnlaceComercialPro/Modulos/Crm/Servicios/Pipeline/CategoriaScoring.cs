namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>Score categories, with the labels LeadScoreDto.Categoria documents.</summary>
public static class CategoriaScoring
{
    public const string AltaProbabilidad = "🔥 Caliente";
    public const string Media = "🌡 Tibio";
    public const string Baja = "🧊 Frío";
}
