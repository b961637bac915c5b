/*
 * Plain property classes with no logic or shared state: a segment filter that each campaign
 * carries, plus shapes for a list row, a segment preview, a send result and a count report.
 */
namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>
/// Every criterion except NivelContacto is nullable, so an unset value stays distinct from 0 or an
/// empty string; NivelContacto is a plain bool and defaults to false.
/// </summary>
public class FiltroSegmento
{
    public string? Fuente { get; set; }
    public bool NivelContacto { get; set; }
    public string? Origen { get; set; }
    public string? Estatus { get; set; }
    public int? ScoreMin { get; set; }
    public string? Campania { get; set; }
    public string? Ciudad { get; set; }
    public string? Sector { get; set; }
    public string? EstadoGeo { get; set; }
    public string? Health { get; set; }
    public int? LicenciaPorVencerDias { get; set; }
    public int? InactivoDiasSinFacturar { get; set; }
    public decimal? FacturacionMinima { get; set; }
}

public class CampanaDto
{
    public int IdCampana { get; set; }
    public string Nombre { get; set; } = "";
    public string Asunto { get; set; } = "";
    public string? CuerpoHtml { get; set; }
    public string? CuerpoTexto { get; set; }
    /// <summary>
    /// Starts as an empty filter, so a new campaign never has a null Filtro and all its nullable
    /// criteria begin unset.
    /// </summary>
    public FiltroSegmento Filtro { get; set; } = new();
    public string? Estado { get; set; }
    public string? EmpresaOrigen { get; set; }
}

public class CampanaListItem
{
    public int IdCampana { get; set; }
    public string Nombre { get; set; } = "";
    public string Asunto { get; set; } = "";
    public string Estado { get; set; } = "";
    public DateTime FechaCreacion { get; set; }
    public DateTime? FechaEnvio { get; set; }
    public int TotalEnviados { get; set; }
}

public class SegmentoPreview
{
    public int Total { get; set; }
    public int ConCorreo { get; set; }
    /// <summary>
    /// Rows are typed as object, so any row shape fits; the list starts empty rather than null.
    /// </summary>
    public List<object> Muestra { get; set; } = new();
}

public class EnvioCampanaResult
{
    /// <summary>
    /// Ok is false until something sets it.
    /// </summary>
    public bool Ok { get; set; }
    public string? Error { get; set; }
    public int Enviados { get; set; }
    public int Suprimidos { get; set; }
    public bool Encolada { get; set; }
}

public class CampanaReporte
{
    public int Enviados { get; set; }
    public int Aperturas { get; set; }
    public int Clics { get; set; }
}
