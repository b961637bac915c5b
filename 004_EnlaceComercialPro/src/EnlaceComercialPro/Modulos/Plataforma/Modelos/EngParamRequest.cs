/*
 * Carries one engine parameter to save: its numeric id, its value (empty by default) and a hidden
 * flag.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class EngParamRequest
{
    public long ModuleParameterID { get; set; }
    public string Valor { get; set; } = "";
    public bool Oculto { get; set; }
}
