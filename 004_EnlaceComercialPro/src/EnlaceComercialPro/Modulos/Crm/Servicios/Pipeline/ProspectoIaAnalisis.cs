/*
 * Carries a prospect analysis as four string fields, each mapped by System.Text.Json to a fixed
 * camelCase JSON key for reading and writing.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public class ProspectoIaAnalisis
{
    /// <summary>
    /// Keys absent from the JSON leave their property null, since none has an initializer.
    /// </summary>
    [System.Text.Json.Serialization.JsonPropertyName("resumen")]
    public string Resumen { get; set; }

    [System.Text.Json.Serialization.JsonPropertyName("siguienteAccion")]
    public string SiguienteAccion { get; set; }

    [System.Text.Json.Serialization.JsonPropertyName("prioridad")]
    public string Prioridad { get; set; }

    [System.Text.Json.Serialization.JsonPropertyName("borradorMensaje")]
    public string BorradorMensaje { get; set; }
}
