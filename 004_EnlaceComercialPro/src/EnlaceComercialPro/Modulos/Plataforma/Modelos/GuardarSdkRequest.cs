/*
 * Carries the module ids to save, starting as an empty list when the body leaves moduleIds out.
 */
using System.Collections.Generic;
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>Payload para guardar los módulos a cargar desde el SDK.</summary>
public class GuardarSdkRequest
{
    public List<int> moduleIds { get; set; } = new();
}
