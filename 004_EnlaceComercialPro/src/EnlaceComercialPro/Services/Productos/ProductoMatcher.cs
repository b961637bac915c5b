/*
 * Plain data holders for product matching: a catalogue candidate with its keys and tax rate, and a
 * suggested product with a confidence score.
 */
namespace EnlaceComercialPro.Services.Productos;

/// <summary>
/// Candidato de producto del catálogo para matching.
/// </summary>
public sealed class ProductoCandidato
{
    public long ProductID { get; set; }
    public string Clave { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? ClaveProdServ { get; set; } = "";
    public decimal? TaxPerc { get; set; }
}

/// <summary>
/// Un producto sugerido, con confianza 0-100.
/// </summary>
public sealed class ProductoSugerido
{
    public long ProductID { get; set; }
    public string Clave { get; set; } = "";
    public string Nombre { get; set; } = "";
    /// <summary>
    /// The setter does not clamp values to 0-100.
    /// </summary>
    public int Confianza { get; set; }
}
