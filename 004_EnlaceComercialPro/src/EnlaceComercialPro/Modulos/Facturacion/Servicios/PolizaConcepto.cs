/*
 * Fills a sales entry description template by replacing bracketed tokens with text and cuts the
 * result to the length the entry system accepts; Armar keeps no state between calls.
 */
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Armado puro de la descripción (concepto) de la póliza de venta, sin base de
/// datos, para poder probarlo con tests unitarios.
///
/// Plantilla por defecto: una SOLA línea, sin saltos.
/// </summary>
public static class PolizaConcepto
{
    /// <summary>Longitud máxima de la descripción en el sistema POLIZAS.</summary>
    public const int Maximo = 255;

    /// <summary>Plantilla por omisión. Tokens: [TipoDocumento] [Serie] [Folio] [IDDocumento] [Recipiente] [Referencia].</summary>
    public const string PlantillaVenta =
        "[TipoDocumento] No.[Serie][Folio] (ID[IDDocumento]) - [Recipiente]";

    /// <summary>
    /// Reemplaza los tokens de la plantilla, recorta los espacios del resultado y
    /// después lo limita a <see cref="Maximo"/> caracteres.
    /// </summary>
    public static string Armar(
        string? plantilla,
        string? tipoDocumento,
        string? serie,
        string? folio,
        long idDocumento,
        string? recipiente,
        string? referencia = null)
    {
        // Tokens are matched ignoring case, so "[folio]" works too, and null values become empty
        // text. With the default template, "Factura", "A", "123", 45 and "Cliente" give "Factura
        // No.A123 (ID45) - Cliente". An empty recipient leaves a trailing "- ", whose space the
        // final Trim removes.
        var s = (string.IsNullOrWhiteSpace(plantilla) ? PlantillaVenta : plantilla!.Trim())
            .Replace("[TipoDocumento]", (tipoDocumento ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
            .Replace("[Serie]", (serie ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
            .Replace("[Folio]", (folio ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
            .Replace("[IDDocumento]", idDocumento.ToString(CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)
            .Replace("[Recipiente]", (recipiente ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
            .Replace("[Referencia]", (referencia ?? "").Trim(), StringComparison.OrdinalIgnoreCase)
            .Trim();

        // The cut comes after trimming and is not trimmed again, so a 300-character result keeps
        // characters 0 to 254 and may end in a space.
        if (s.Length > Maximo)
            s = s[..Maximo];

        return s;
    }
}
