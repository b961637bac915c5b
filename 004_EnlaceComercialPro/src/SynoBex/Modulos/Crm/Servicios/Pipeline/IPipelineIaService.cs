/*
 * Contract for the AI analysis of one prospect, optionally given a seller name.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>Asesor IA del Pipeline: análisis de un prospecto.</summary>
public interface IPipelineIaService
{
    Task<ProspectoIaAnalisis> AnalizarProspectoAsync(int idProspecto, string? vendedor = null);
}
