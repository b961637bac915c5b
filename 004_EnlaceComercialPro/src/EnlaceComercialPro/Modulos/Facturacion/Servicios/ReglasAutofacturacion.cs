/*
 * Checks a self-invoicing request before any network or database work, turns the stamping helper's
 * JSON reply into a RespuestaBridgeFactura, and supplies the name, content type and not-found
 * message for a downloaded CFDI. MotivoNoFacturable returns a message or null. LeerRespuestaBridge
 * reads the helper's body and never throws. The download helpers take the bool produced by EsXml.
 * Messages come either from the constants here or from Motivos, and JSON property names come from
 * Campos.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Reglas PURAS de Autofacturación, validables sin red ni BD.
/// </summary>
public static partial class ReglasAutofacturacion
{
    /// <summary>RFC del público general en CFDI: NO es un receptor registrable.</summary>
    public const string RfcPublicoGeneral = "XAXX010101000";

    /// <summary>Módulo de facturas.</summary>
    public const int ModuloFactura = 21;

    // Mensajes de error visibles al cliente.
    public const string TicketNoEncontrado = "No se encontró el ticket o el monto no coincide.";
    public const string TicketYaFacturado = "Este ticket ya ha sido facturado anteriormente.";
    public const string TicketConCliente = "Este ticket ya está a nombre de un cliente; no se puede refacturar desde aquí.";
    public const string TicketEnProceso = "Este ticket ya se está facturando. Espera unos segundos.";
    public const string FolioInvalido = "Folio inválido.";
    public const string ErrorConsultarTicket = "No se pudo consultar el ticket. Inténtalo de nuevo.";
    public const string RfcNoRegistrado = "RFC no registrado.";
    public const string ErrorConsultarRfc = "No se pudo consultar el RFC.";
    /// <summary>
    /// Also returned by LeerRespuestaBridge whenever the reply cannot be parsed.
    /// </summary>
    public const string ErrorBridge = "No se pudo generar la factura. Verifica que el SDK esté disponible e inténtalo de nuevo.";
    public const string BridgeNoTimbro = "El SDK no pudo timbrar la factura.";
    public const string ErrorGenerar = "Ocurrió un error al generar la factura. Inténtalo de nuevo.";
    public const string DocumentoInvalido = "Documento inválido.";
    public const string CfdiNoEncontrado = "No se encontró el CFDI.";
    public const string ErrorDescargar = "No se pudo descargar el comprobante.";

    /// <summary>
    /// ¿El RFC del receptor es el público general en CFDI? Se compara el RFC
    /// recortado y sin distinguir mayúsculas.
    /// </summary>
    public static bool EsPublicoGeneral(string? rfc)
        => (rfc ?? "").Trim().Equals(RfcPublicoGeneral, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Validaciones PREVIAS que no requieren red ni BD (folio primero, luego el
    /// RFC). <c>null</c> si el documento es facturable.
    /// </summary>
    public static string? MotivoNoFacturable(string? folioDocumento, string? rfcCliente)
    {
        // Only null or empty is rejected, so a folio made of spaces passes this check.
        if (string.IsNullOrEmpty(folioDocumento))
            return Motivos.FolioInvalido;

        // Checked after the folio, so a missing folio is reported even when the RFC is also the
        // general public one. The comparison trims and ignores case, so " xaxx010101000" is
        // refused too.
        if (EsPublicoGeneral(rfcCliente))
            return Motivos.RfcPublicoGeneral;

        // null means neither pre-check found a problem.
        return null;
    }

    /// <summary>
    /// Interpreta el cuerpo JSON devuelto por el bridge: si <c>ok</c> viene
    /// falso, el mensaje considera primero <c>mensaje_usuario</c> y luego
    /// <c>error</c>, sustituyendo un mensaje vacío por el literal original. Si no,
    /// se lee <c>cfdi_xml</c> (como texto, o su representación JSON si no lo es)
    /// y el id del documento. Cualquier excepción de parseo se degrada a una
    /// respuesta de cuerpo ilegible.
    /// </summary>
    public static RespuestaBridgeFactura LeerRespuestaBridge(string cuerpo)
    {
        try
        {
            // A null body is parsed as empty text, which is not valid JSON and therefore ends in
            // the catch.
            var root = JsonDocument.Parse(cuerpo ?? "").RootElement;

            // ok presente y falso: error del proceso.
            if (root.TryGetProperty(Campos.Ok, out var okElem) && okElem.ValueKind == JsonValueKind.False)
            {
                // mensaje_usuario wins whenever the property exists. If it holds JSON null, error
                // is not read and the text is empty. If it holds a non-string value, GetString
                // throws and the catch applies.
                var err = root.TryGetProperty(Campos.MensajeUsuario, out var e1)
                    ? e1.GetString() ?? ""
                    : root.TryGetProperty(Campos.Error, out var e2) ? e2.GetString() ?? "" : "";
                // An empty text is replaced by Motivos.BridgeNoTimbro for the display message,
                // while the raw and possibly empty text is kept as the fourth argument.
                return new RespuestaBridgeFactura(false, true, string.IsNullOrEmpty(err) ? Motivos.BridgeNoTimbro : err, err, "", 0);
            }

            // Only an explicit false for ok takes the branch above. A missing ok, true or any
            // other kind reaches here and is read as success, with empty XML when cfdi_xml is
            // absent.
            var xml = root.TryGetProperty(Campos.CfdiXml, out var xElem)
                ? (xElem.ValueKind == JsonValueKind.String ? xElem.GetString() ?? "" : xElem.ToString())
                : "";
            // A number that does not fit in a long or has a fraction gives 0. A value that is not
            // a number makes TryGetInt64 throw, which the catch turns into the unreadable-body
            // reply.
            var docId = root.TryGetProperty(Campos.DocumentId, out var dElem) && dElem.TryGetInt64(out var docIdVal) ? docIdVal : 0L;
            return new RespuestaBridgeFactura(true, true, Motivos.ExitoTimbrado, "", xml, docId);
        }
        catch
        {
            // Any parse or read failure gives ErrorBridge, with the second flag false and no XML
            // or id.
            return new RespuestaBridgeFactura(true, false, ErrorBridge, "", "", 0);
        }
    }

    /// <summary>
    /// Descarga de CFDI: comparación sin distinguir mayúsculas con "xml".
    /// Cualquier otro valor (incluso nulo) se trata como PDF.
    /// </summary>
    public static bool EsXml(string? tipo)
        => string.Equals(tipo, "xml", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Nombre de archivo de la descarga: el folio o, si no hay, el id del
    /// documento, normalizado (Trim + quitar '/' y '\'), texto "FACTURA_" y
    /// extensión .xml/.pdf según el tipo.
    /// </summary>
    public static string NombreArchivoCfdi(string? folio, long documentId, bool esXml)
    {
        // A null or blank folio falls back to the id, so folio " " with id 77 and PDF type gives
        // "FACTURA_77.pdf".
        string aux = string.IsNullOrWhiteSpace(folio) ? documentId.ToString() : folio;
        // Only forward and back slashes are removed, and every other character stays, so " A/12 "
        // becomes "A12".
        aux = aux.Trim().Replace("/", "").Replace("\\", "");
        return $"FACTURA_{aux}.{(esXml ? "xml" : "pdf")}";
    }

    /// <summary>
    /// Content-Type: XML → <c>application/xml</c>; TODO LO DEMÁS → <c>application/pdf</c>.
    /// </summary>
    public static string TipoContenido(bool esXml)
        => esXml ? "application/xml" : "application/pdf";

    /// <summary>
    /// Mensaje 404 de descarga para el tipo indicado (PDF o XML).
    /// </summary>
    public static string ArchivoNoDisponible(bool esXml)
        => esXml ? Motivos.XmlNoEnCarpeta : Motivos.PdfNoEnCarpeta;
}
