/*
 * Catalogue edit whose Fuente defaults to empty while the other fields are nullable, so each may
 * be left absent.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class CatalogoEdicionEstudio
{
    public string Fuente { get; set; } = "";

    public string? Descripcion { get; set; }

    public bool? Habilitado { get; set; }

    public bool? Destacado { get; set; }
}
