/*
 * Holds one landing page as a plain mutable record, with no validation or behaviour of its own;
 * Slug, Nombre and Estado get defaults, and the other strings start out null.
 */
using Dapper;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

public class LandingPage
{
    public int    IdLanding      { get; set; }
    public string EmpresaOrigen  { get; set; }
    public string Slug           { get; set; } = "";
    public string Nombre         { get; set; } = "";
    public string Titulo         { get; set; }
    public string? HtmlContenido  { get; set; }
    public string? CssContenido   { get; set; }
    public string? CamposJson     { get; set; }
    public string? Origen         { get; set; }
    public string? Campania       { get; set; }
    public string? RedirectGracias{ get; set; }
    public string? PixelMeta      { get; set; }
    public string? PixelGoogle    { get; set; }
    /// <summary>
    /// A newly constructed page is in the "Borrador" state until something assigns another value.
    /// </summary>
    public string Estado         { get; set; } = "Borrador";
    /// <summary>
    /// Vistas and Leads start at zero.
    /// </summary>
    public int    Vistas          { get; set; }
    public int    Leads           { get; set; }
    public DateTime FechaCreacion { get; set; }
}
