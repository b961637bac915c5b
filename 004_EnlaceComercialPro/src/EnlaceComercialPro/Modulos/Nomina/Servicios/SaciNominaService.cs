/*
 * Two plain data holders for SACI outcomes, one for a connectivity ping and one for a demo
 * stamping; they hold no logic and callers fill every field.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>Resultado de un ping (conectividad) hacia SACI.</summary>
public class SaciPingResultado
{
    public bool Ok { get; set; }
    public int HttpStatus { get; set; }
    public string? Endpoint { get; set; }
    public string? Detalle { get; set; }
}

/// <summary>Resultado del timbrado demo.</summary>
public class SaciTimbradoResultado
{
    public bool Ok { get; set; }
    /// <summary>
    /// Starts as true, so a new result reports demo mode unless a caller sets it to false.
    /// </summary>
    public bool Demo { get; set; } = true;
    public bool LlamoAlPac { get; set; }
    public int HttpStatus { get; set; }
    public string? Uuid { get; set; }
    public string? FechaTimbrado { get; set; }
    public string? Mensaje { get; set; }
    public string? RespuestaCruda { get; set; }
    public string? RespuestaCompleta { get; set; }
}
