/*
 * Holds page format, margins, background printing, orientation and a label for an HTML-to-PDF
 * conversion, all with defaults so an empty instance is usable.
 */
using Microsoft.Data.SqlClient;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text.Json;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Opciones de formato para la conversión de HTML a PDF
/// </summary>
public class PdfOpciones
{
    public string Formato { get; set; } = "Letter";
    /// <summary>
    /// Margins are strings carrying a unit, such as 0.4in.
    /// </summary>
    public string MargenTop { get; set; } = "0.4in";
    public string MargenBottom { get; set; } = "0.4in";
    public string MargenLeft { get; set; } = "0.4in";
    public string MargenRight { get; set; } = "0.4in";
    public bool ImprimirFondo { get; set; } = true;
    public bool Horizontal { get; set; } = false;
    public string Etiqueta { get; set; } = "Imagen 1";
}
