/*
 * A mutable data holder whose only computed member, NombreArchivo, turns each Folio character that
 * is not a letter, digit or hyphen into an underscore and wraps the result as OC_ plus folio plus
 * .pdf.
 */
using System.Linq;

namespace EnlaceComercialPro.Modulos.Compras.Servicios;

/// <summary>
/// Documento de orden de compra preparado para vista previa o para envío por correo.
/// </summary>
public sealed class OrdenCompraDocumento
{
    public long OcId { get; set; }
    /// <summary>
    /// Feeds NombreArchivo: "A/7 b" gives "OC_A_7_b.pdf", and the empty default gives "OC_.pdf".
    /// </summary>
    public string Folio { get; set; } = "";
    public string Proveedor { get; set; } = "";
    public string ProveedorRfc { get; set; } = "";
    public string EmailProveedor { get; set; } = "";
    public string EmailContacto { get; set; } = "";
    public decimal Total { get; set; }
    /// <summary>
    /// Stays MXN unless a caller sets another currency.
    /// </summary>
    public string Moneda { get; set; } = "MXN";

    /// <summary>
    /// Fragmento HTML del cuerpo del correo.
    /// </summary>
    public string Html { get; set; } = "";

    /// <summary>
    /// PDF del documento, cuando ya está disponible.
    /// </summary>
    public byte[]? Pdf { get; set; }

    public bool Anulada { get; set; }

    /// <summary>
    /// Nombre de archivo público del PDF adjunto al correo: un prefijo, el folio
    /// sanitizado y la extensión .pdf.
    /// </summary>
    public string NombreArchivo =>
        string.Concat("OC_", new string(Folio.Select(c => char.IsLetterOrDigit(c) || c == '-' ? c : '_').ToArray()), ".pdf");
}
