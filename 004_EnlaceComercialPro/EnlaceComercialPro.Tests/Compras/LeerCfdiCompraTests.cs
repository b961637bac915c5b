/*
 * Feeds a CFDI invoice to ComprasController.LeerXml as an uploaded file and checks the CompraDto
 * it returns. The checks cover the UUID from the timbre, the supplier, the folio built from Serie
 * and Folio, the totals, the tax, the credit days and the line items. Leer swaps
 * CultureInfo.CurrentCulture so the same invoice can be read as if on a server with comma
 * decimals, and restores it in finally even when LeerXml throws. Non-CFDI XML and a null file must
 * both give 400.
 */
using System.Globalization;
using System.Text;
using EnlaceComercialPro.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Compras;

public class LeerCfdiCompraTests
{
    private const string Cfdi = """
        <?xml version="1.0" encoding="UTF-8"?>
        <cfdi:Comprobante xmlns:cfdi="http://www.sat.gob.mx/cfd/4" xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital"
            Version="4.0" Serie="A" Folio="123" Fecha="2026-03-01T10:00:00" SubTotal="1000.00" Total="1160.00"
            Moneda="MXN" MetodoPago="PPD" CondicionesDePago="30 DIAS">
          <cfdi:Emisor Rfc="GSA010101AB1" Nombre="GRANOS SA" RegimenFiscal="601"/>
          <cfdi:Conceptos>
            <cfdi:Concepto ClaveProdServ="50221101" NoIdentificacion="ARZ-25" Descripcion="Arroz 25 kg" Cantidad="2" ValorUnitario="500.00" Importe="1000.00"/>
          </cfdi:Conceptos>
          <cfdi:Impuestos TotalImpuestosTrasladados="160.00"/>
          <cfdi:Complemento>
            <tfd:TimbreFiscalDigital UUID="6F1B2C3D-0000-4000-8000-00000000ABCD"/>
          </cfdi:Complemento>
        </cfdi:Comprobante>
        """;

    private static IActionResult Leer(string xml) => Leer(xml, CultureInfo.InvariantCulture);

    private static IActionResult Leer(string xml, CultureInfo servidor)
    {
        var cultura = CultureInfo.CurrentCulture;
        CultureInfo.CurrentCulture = servidor;
        try
        {
            // Trimming keeps the XML declaration as the very first characters, which an XML parser
            // requires.
            var bytes = Encoding.UTF8.GetBytes(xml.Trim());
            var archivo = new FormFile(new MemoryStream(bytes), 0, bytes.Length, "archivo", "factura.xml");
            // LeerXml is called without the controller's dependencies, so both are null.
            return new ComprasController(null!, null!).LeerXml(archivo);
        }
        finally { CultureInfo.CurrentCulture = cultura; }
    }

    [Fact]
    public void ElCfdiDelProveedor_SeLeeEnUnaCompraConPartidasTimbreYDiasDeCredito()
    {
        var compra = Assert.IsType<CompraDto>(Assert.IsType<OkObjectResult>(Leer(Cfdi)).Value);

        Assert.Equal("6F1B2C3D-0000-4000-8000-00000000ABCD", compra.Uuid);
        // Folio joins Serie A and Folio 123 into A123, and DiasCredito 30 is read from
        // CondicionesDePago.
        Assert.Equal(("GSA010101AB1", "GRANOS SA", "A123"), (compra.ProveedorRFC, compra.ProveedorNombre, compra.Folio));
        Assert.Equal((1000m, 1160m, 160m), (compra.Subtotal, compra.Total, compra.TotalImpuestos));
        Assert.Equal(30, compra.DiasCredito);
        var partida = Assert.Single(compra.Partidas);
        Assert.Equal(("ARZ-25", 2m, 500m), (partida.NoIdentificacion, partida.Cantidad, partida.ValorUnitario));
    }

    [Fact]
    public void EnUnServidorConComaDecimal_LosImportesDelCfdiNoSeInflan()
    {
        var coma = (CultureInfo)CultureInfo.InvariantCulture.Clone();
        // With ',' as the decimal and '.' as the group separator, a culture-sensitive parse would
        // read 1160.00 as 116000. The asserts show the amounts are parsed independently of
        // CurrentCulture.
        coma.NumberFormat.NumberDecimalSeparator = ",";
        coma.NumberFormat.NumberGroupSeparator = ".";

        var compra = Assert.IsType<CompraDto>(Assert.IsType<OkObjectResult>(Leer(Cfdi, coma)).Value);

        Assert.Equal((1000m, 1160m, 160m), (compra.Subtotal, compra.Total, compra.TotalImpuestos));
        Assert.Equal((2m, 500m, 1000m), (compra.Partidas[0].Cantidad, compra.Partidas[0].ValorUnitario, compra.Partidas[0].Importe));
    }

    [Fact]
    public void UnXmlQueNoEsCfdi_SeRechaza()
    {
        // A root element that is not a cfdi:Comprobante is refused, and so is a missing file.
        Assert.IsType<BadRequestObjectResult>(Leer("<Factura Total=\"1\"/>"));
        Assert.IsType<BadRequestObjectResult>(new ComprasController(null!, null!).LeerXml(null!));
    }
}
