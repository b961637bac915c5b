/*
 * Request shape for creating or updating a contract template, including its list of clauses.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class ContratoPlantillaReq
{
    /// <summary>
    /// Nullable template id.
    /// </summary>
    public int? IdPlantilla { get; set; }
    public string? Nombre { get; set; }
    public int? IdTipo { get; set; }
    public string? Descripcion { get; set; }
    public string? AlcanceLegalDefault { get; set; }
    public List<ClausulaReq>? Clausulas { get; set; }
}
