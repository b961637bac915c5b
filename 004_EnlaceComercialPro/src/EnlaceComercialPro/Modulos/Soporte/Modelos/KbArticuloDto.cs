/*
 * A knowledge-base article as KbService reads, saves and lists it (written from its callers).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class KbArticuloDto
{
    public int IdArticulo { get; set; }
    public int? IdCategoria { get; set; }
    public string Titulo { get; set; } = "";
    public string? Slug { get; set; }
    public string? Resumen { get; set; }
    public string Contenido { get; set; } = "";
    public string? Tags { get; set; }
    public bool Publicado { get; set; }
}
