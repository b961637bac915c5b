/*
 * Contract for the AI analysis of one prospect, optionally given a seller name.
 */
using SynoBex.Modulos.Crm.Modelos;

namespace SynoBex.Modulos.Crm.Servicios.Pipeline;

/// <summary>Asesor IA del Pipeline: análisis de un prospecto.</summary>
public interface IPipelineIaService
{
    Task<ProspectoIaAnalisis> AnalizarProspectoAsync(int idProspecto, string? vendedor = null);
}
