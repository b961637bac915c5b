/*
 * Plain settable holder for a stamped receipt's XML and PDF paths, folio and UUID, with no
 * validation.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Modelos;

/// <summary>
/// Rutas de los archivos fiscales de un CFDI timbrado (XML + PDF) para adjuntar en envío, con su
/// folio y UUID.
/// </summary>
public class CfdiRutas
{
    public string XmlPath { get; set; }
    public string PdfPath { get; set; }
    public string Folio { get; set; }
    public string Uuid { get; set; }
}
