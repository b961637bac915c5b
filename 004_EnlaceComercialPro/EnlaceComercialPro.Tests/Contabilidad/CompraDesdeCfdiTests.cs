/*
 * Covers turning a received CFDI into a purchase. AplicarPartidas maps the SAT items onto purchase
 * lines, and Validar rejects purchases with no lines or a zero total. CfdiCarpetaLector.Leer
 * classifies a CFDI 4.0 document against the receiving company's RFC. The documents are built in
 * memory with the cfdi and stamp namespaces.
 */
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using SynoBex.Modulos.Contabilidad.Servicios;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class CompraDesdeCfdiTests
{
    [Fact]
    public void AplicarPartidas_ConvierteTasaFraccionYReconstruyeImporte()
    {
        var c = new CompraCfdi();

        // The first item has an amount of 0, so its base is rebuilt as 2 × 50 = 100, and its rate
        // 0.16, a fraction, becomes 16. The second has quantity 0, so it becomes quantity 1 priced
        // at its amount of 30.
        CompraDesdeCfdi.AplicarPartidas(new[]
        {
            new PartidaCfdiSat("01010101", "Tornillo", 2m, 50m, 0m, 0.16m),
            new PartidaCfdiSat("01010102", "Servicio", 0m, 10m, 30m, 16m),
        }, c);

        Assert.Equal(2, c.Lineas.Count);
        Assert.Equal(100m, c.Lineas[0].Base);
        Assert.Equal(16m, c.Lineas[0].TasaIva);
        Assert.Equal(50m, c.Lineas[0].Precio);
        Assert.Equal(1m, c.Lineas[1].Cantidad);
        Assert.Equal(30m, c.Lineas[1].Precio);
    }

    [Fact]
    public void Validar_RechazaSinConceptosOConTotalCero()
    {
        // With no lines the result is status 502, even though the total is 10.
        Assert.Equal(502, CompraDesdeCfdi.Validar(new CompraCfdi { Total = 10m })!.Status);

        var c = new CompraCfdi();
        c.Lineas.Add(new LineaCompra { Base = 10m });
        // With a line present but a total of 0, the message names the Total.
        Assert.Contains("Total", CompraDesdeCfdi.Validar(c)!.Mensaje);
    }

    [Fact]
    public void LecturaDeCarpeta_ClasificaPorReceptorYTimbre()
    {
        XNamespace cfdi = "http://www.sat.gob.mx/cfd/4";
        XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        // Builds a comprobante for the given receiver. When timbre is false, Complemento is added
        // empty because a null child is ignored.
        XDocument Doc(string receptor, bool timbre) => new(new XElement(cfdi + "Comprobante",
            new XAttribute("Version", "4.0"), new XAttribute("Total", "116.00"), new XAttribute("SubTotal", "100"),
            new XAttribute("TipoDeComprobante", "I"),
            new XElement(cfdi + "Emisor", new XAttribute("Rfc", "aaa010101aaa"), new XAttribute("Nombre", "Proveedor")),
            new XElement(cfdi + "Receptor", new XAttribute("Rfc", receptor)),
            new XElement(cfdi + "Complemento", timbre
                ? new XElement(tfd + "TimbreFiscalDigital", new XAttribute("UUID", "6f1c1d2e-3b4a-4c5d-8e9f-0a1b2c3d4e5f"))
                : null)));

        // A matching receiver gives Valido. The emitter RFC and the UUID come back uppercased, and
        // the total is parsed as 116.
        var (ok, leido) = CfdiCarpetaLector.Leer(Doc("BBB010101BB1", true), "BBB010101BB1");
        Assert.Equal(LecturaCfdiCarpeta.Valido, ok);
        Assert.Equal("AAA010101AAA", leido!.RfcEmisor);
        Assert.Equal(116m, leido.Total);
        Assert.Equal("6F1C1D2E-3B4A-4C5D-8E9F-0A1B2C3D4E5F", leido.Uuid);

        // A different receiver gives DeOtraEmpresa. A different receiver with no stamp gives
        // ErrorXml, so the missing stamp wins over the receiver mismatch.
        Assert.Equal(LecturaCfdiCarpeta.DeOtraEmpresa, CfdiCarpetaLector.Leer(Doc("XYZ010101XY1", true), "BBB010101BB1").Resultado);
        Assert.Equal(LecturaCfdiCarpeta.ErrorXml, CfdiCarpetaLector.Leer(Doc("XYZ010101XY1", false), "BBB010101BB1").Resultado);
    }

    [Fact]
    public void LecturaDeCarpeta_NotaDeCreditoSeRegistraComoEgreso()
    {
        XNamespace cfdi = "http://www.sat.gob.mx/cfd/4";
        XNamespace tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        var doc = new XDocument(new XElement(cfdi + "Comprobante",
            new XAttribute("Version", "4.0"), new XAttribute("Total", "58.00"), new XAttribute("TipoDeComprobante", "E"),
            new XElement(cfdi + "Emisor", new XAttribute("Rfc", "AAA010101AAA")),
            new XElement(cfdi + "Receptor", new XAttribute("Rfc", "BBB010101BB1")),
            new XElement(cfdi + "Complemento",
                new XElement(tfd + "TimbreFiscalDigital", new XAttribute("UUID", "7a2b3c4d-5e6f-4a1b-9c2d-3e4f5a6b7c8d")))));

        // Type "E" is carried through, so a credit note is recorded with its own comprobante type.
        Assert.Equal("E", CfdiCarpetaLector.Leer(doc, "BBB010101BB1").Cfdi!.TipoComprobante);
    }
}
