/*
 * The body of the older templates API's clone action (Controllers/PlantillasController.cs). Same
 * shape as the record in Models/EnlaceComercialModels.cs, a file left out because module Modelos
 * repeat most of its types.
 */
namespace EnlaceComercialPro.Models;

public record ClonarPlantillaReq
{
    public string Origen { get; set; } = "";
    public string Destino { get; set; } = "";
}
