/*
 * Holds one sidebar menu entry's display, target and requirements; an entry with only Seccion set
 * serves as a section header, and Activo and Stub are set at render time.
 */
namespace EnlaceSuite.Shared.Models;

public class SuiteMenuItem
{
    public string Etiqueta { get; init; } = "";
    public string Icono { get; init; } = "";
    public string? Url { get; init; }
    public string? Clave { get; init; }
    public string? Seccion { get; init; }
    public IReadOnlyCollection<string> PermisosRequiere { get; init; } = Array.Empty<string>();
    public string? AppRequiere { get; init; }
    public string? Variant { get; init; }
    public bool Activo { get; set; }
    public bool Stub { get; set; }
}
