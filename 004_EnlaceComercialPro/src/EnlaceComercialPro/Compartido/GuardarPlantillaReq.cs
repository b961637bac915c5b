/*
 * The body of the older templates API's save action (Controllers/PlantillasController.cs). Same
 * shape as the record in Models/EnlaceComercialModels.cs, a file left out because module Modelos
 * repeat most of its types.
 */
namespace EnlaceComercialPro.Models;

public record GuardarPlantillaReq
{
    public string Nombre { get; set; } = "";
    public string Contenido { get; set; } = "";
}
