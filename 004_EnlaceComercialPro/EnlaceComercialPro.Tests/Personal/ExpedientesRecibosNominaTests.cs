/*
 * Tests how a stored payroll receipt is read: gzip bytes are decompressed, loaded with
 * CargarXmlSeguro, then walked with E and Es. These find children by local name whatever the
 * namespace prefix.
 */
using System.IO.Compression;
using System.Text;
using System.Xml;
using EnlaceComercialPro.Modulos.Personal.Controllers;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesRecibosNominaTests
{
    private static byte[] Gzip(string texto)
    {
        using var ms = new MemoryStream();
        // The GZipStream must be disposed before ToArray so the compressed tail is flushed into
        // the buffer; the inner using block ensures this.
        using (var gz = new GZipStream(ms, CompressionMode.Compress)) gz.Write(Encoding.UTF8.GetBytes(texto));
        return ms.ToArray();
    }

    [Fact]
    public void El_recibo_guardado_se_descomprime_y_se_leen_sus_nodos_de_nomina()
    {
        var xml = "<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/4\" xmlns:nomina12=\"http://www.sat.gob.mx/nomina12\">"
                + "<cfdi:Emisor Rfc=\"AAA010101AAA\"/><cfdi:Complemento><nomina12:Nomina TotalPercepciones=\"1500.00\">"
                + "<nomina12:Percepciones><nomina12:Percepcion Clave=\"001\"/><nomina12:Percepcion Clave=\"002\"/></nomina12:Percepciones>"
                + "</nomina12:Nomina></cfdi:Complemento></cfdi:Comprobante>";

        var root = ExpedientesRecibosNominaController.CargarXmlSeguro(ExpedientesRecibosNominaController.Descomprimir(Gzip(xml))).Root;
        var nomina = ExpedientesRecibosNominaController.E(ExpedientesRecibosNominaController.E(root, "Complemento"), "Nomina");

        Assert.Equal("1500.00", nomina!.Attribute("TotalPercepciones")!.Value);
        // Es returns every matching child, here both Percepcion nodes.
        Assert.Equal(2, ExpedientesRecibosNominaController.Es(ExpedientesRecibosNominaController.E(nomina, "Percepciones"), "Percepcion").Count());
        // A missing child gives null instead of throwing.
        Assert.Null(ExpedientesRecibosNominaController.E(root, "Receptor"));
    }

    [Fact]
    public void Un_recibo_con_DOCTYPE_se_rechaza()
    {
        // An inline DTD declaring an entity must make the load throw XmlException instead of
        // expanding it.
        var xml = "<!DOCTYPE x [<!ENTITY e \"v\">]><Comprobante>&e;</Comprobante>";
        Assert.Throws<XmlException>(() => ExpedientesRecibosNominaController.CargarXmlSeguro(Encoding.UTF8.GetBytes(xml)));
    }
}
