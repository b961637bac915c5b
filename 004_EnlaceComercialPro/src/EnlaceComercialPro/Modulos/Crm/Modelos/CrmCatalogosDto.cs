/*
 * Holds CRM catalogs: pipeline stages, deal close reasons typed by outcome, and activity templates
 * with suggested text and timing.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class EtapaCrmDto
{
    public int    IdEtapa     { get; set; }
    public string Nombre      { get; set; } = "";
    /// <summary>
    /// Probabilidad has no range check here, and EsGanada and EsPerdida are independent flags.
    /// </summary>
    public int    Probabilidad { get; set; }
    public int    Orden       { get; set; } = 1;
    public bool   EsGanada    { get; set; }
    public bool   EsPerdida   { get; set; }
    public string? ColorHex   { get; set; }
    public bool   Activo      { get; set; } = true;
    /// <summary>
    /// SlaDias is optional, and a null value means no day count is set.
    /// </summary>
    public int?   SlaDias     { get; set; }
}

public class MotivoCierreDto
{
    public int    IdMotivo    { get; set; }
    public string Nombre      { get; set; } = "";
    public string Tipo        { get; set; } = "GANADO";
    public string? Descripcion { get; set; }
    public bool   Activo      { get; set; } = true;
}

public class PlantillaActividadDto
{
    public int     IdPlantilla      { get; set; }
    public string  Nombre           { get; set; } = "";
    public string  Tipo             { get; set; } = "TAREA";
    public string? AsuntoSugerido   { get; set; }
    public string? NotasSugeridas   { get; set; }
    public int     DiasOffset       { get; set; } = 1;
    /// <summary>
    /// DuracionMinutos is nullable but defaults to 30, so it is empty only when null is set
    /// explicitly.
    /// </summary>
    public int?    DuracionMinutos  { get; set; } = 30;
    public bool    Activo           { get; set; } = true;
}
