/*
 * Tests the builder of the CFDI 4.0 cadena original. Each test builds a Comprobante tree in
 * memory, passes it with its namespace and a date-time string to CfdiCadenaOriginal.Construir, and
 * checks the pipe-separated string it returns. The first test pins the whole field order of a
 * one-concept invoice. The second checks that absent optional attributes leave no empty slots.
 */
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class CfdiCadenaOriginalTests
{
    /// <summary>
    /// Every element name is built in this namespace, and the same value is passed to Construir
    /// along with the element.
    /// </summary>
    private static readonly XNamespace C = "http://www.sat.gob.mx/cfd/4";

    [Fact]
    public void Cadena_original_de_un_cfdi_40()
    {
        // The element has no Fecha attribute; the date reaches the string only through the third
        // argument of Construir.
        var comp = new XElement(C + "Comprobante",
            new XAttribute("Version", "4.0"), new XAttribute("Serie", "A"), new XAttribute("Folio", "10"),
            new XAttribute("FormaPago", "03"), new XAttribute("NoCertificado", "300"), new XAttribute("SubTotal", "100.00"),
            new XAttribute("Moneda", "MXN"), new XAttribute("Total", "116.00"), new XAttribute("TipoDeComprobante", "I"),
            new XAttribute("Exportacion", "01"), new XAttribute("MetodoPago", "PUE"), new XAttribute("LugarExpedicion", "64000"),
            new XElement(C + "Emisor", new XAttribute("Rfc", "AAA010101AAA"), new XAttribute("Nombre", "EMISOR  SA"), new XAttribute("RegimenFiscal", "601")),
            new XElement(C + "Receptor", new XAttribute("Rfc", "XAXX010101000"), new XAttribute("Nombre", "PUBLICO"),
                new XAttribute("DomicilioFiscalReceptor", "64000"), new XAttribute("RegimenFiscalReceptor", "616"), new XAttribute("UsoCFDI", "S01")),
            new XElement(C + "Conceptos", new XElement(C + "Concepto",
                new XAttribute("ClaveProdServ", "01010101"), new XAttribute("Cantidad", "1"), new XAttribute("ClaveUnidad", "H87"),
                new XAttribute("Descripcion", "Pieza"), new XAttribute("ValorUnitario", "100.00"), new XAttribute("Importe", "100.00"),
                new XAttribute("ObjetoImp", "02"),
                new XElement(C + "Impuestos", new XElement(C + "Traslados", new XElement(C + "Traslado",
                    new XAttribute("Base", "100.00"), new XAttribute("Impuesto", "002"), new XAttribute("TipoFactor", "Tasa"),
                    new XAttribute("TasaOCuota", "0.160000"), new XAttribute("Importe", "16.00")))))),
            new XElement(C + "Impuestos", new XAttribute("TotalImpuestosTrasladados", "16.00"),
                new XElement(C + "Traslados", new XElement(C + "Traslado",
                    new XAttribute("Base", "100.00"), new XAttribute("Impuesto", "002"), new XAttribute("TipoFactor", "Tasa"),
                    new XAttribute("TasaOCuota", "0.160000"), new XAttribute("Importe", "16.00")))));

        // The date string is copied as given, and the expected output shows it placed right after
        // Folio and before FormaPago.
        var cadena = CfdiCadenaOriginal.Construir(comp, C, "2025-01-02T10:00:00");

        // Worked through: the string opens with "||", then the Comprobante fields, Emisor,
        // Receptor, each Concepto followed by its Traslado, the top-level Traslado and then
        // TotalImpuestosTrasladados, and it closes with "||". The Nombre "EMISOR  SA" has two
        // spaces and comes out as "EMISOR SA", so a run of spaces collapses to one.
        Assert.Equal("||4.0|A|10|2025-01-02T10:00:00|03|300|100.00|MXN|116.00|I|01|PUE|64000" +
                     "|AAA010101AAA|EMISOR SA|601" +
                     "|XAXX010101000|PUBLICO|64000|616|S01" +
                     "|01010101|1|H87|Pieza|100.00|100.00|02|100.00|002|Tasa|0.160000|16.00" +
                     "|100.00|002|Tasa|0.160000|16.00|16.00||", cadena);
    }

    [Fact]
    public void Sin_serie_ni_folio_no_deja_campos_vacios()
    {
        // Only Version is set and the children have no attributes, so Serie, Folio and every other
        // field are missing.
        var comp = new XElement(C + "Comprobante", new XAttribute("Version", "4.0"),
            new XElement(C + "Emisor"), new XElement(C + "Receptor"), new XElement(C + "Conceptos"));

        var cadena = CfdiCadenaOriginal.Construir(comp, C, "2025-01-02T10:00:00");

        // With Serie and Folio absent, the date follows Version directly; output such as
        // "||4.0|||2025..." with empty slots would fail.
        Assert.StartsWith("||4.0|2025-01-02T10:00:00|", cadena);
    }
}
