/*
 * Renders a stamped payroll CFDI as printable HTML and checks its receiver RFC, formatted totals,
 * amount in words, inline image and the stamp's original string. A second class asserts that the
 * payroll views and the shared layout are compiled into the application assembly.
 */
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Nomina.Servicios;

namespace EnlaceComercialPro.Tests.Nomina;

public class CfdiNominaImpresionTests
{
    /// <summary>
    /// A minimal CFDI 4.0 document carrying a payroll complement and a digital stamp whose
    /// certifier RFC is empty; only the total varies between cases.
    /// </summary>
    private static XDocument Cfdi(string total) => XDocument.Parse($@"
<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" xmlns:nomina12=""http://www.sat.gob.mx/nomina12"" xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital""
  Total=""{total}"" Sello=""ABCDEFGHIJKL12345678"">
  <cfdi:Emisor Rfc=""EKU9003173C9"" Nombre=""ESCUELA KEMPER URGATE""/>
  <cfdi:Receptor Rfc=""XOJI740919U48"" Nombre=""INGRID XODAR JIMENEZ""/>
  <cfdi:Complemento>
    <nomina12:Nomina TotalPercepciones=""1500.00"" TotalDeducciones=""265.50"">
      <nomina12:Percepciones>
        <nomina12:Percepcion TipoPercepcion=""001"" Clave=""P001"" Concepto=""Sueldo"" ImporteGravado=""1200.00"" ImporteExento=""300.00""/>
      </nomina12:Percepciones>
    </nomina12:Nomina>
    <tfd:TimbreFiscalDigital Version=""1.1"" UUID=""UUID-1"" FechaTimbrado=""2026-03-15T10:00:00"" RfcProvCertif="""" SelloCFD=""S"" NoCertificadoSAT=""300""/>
  </cfdi:Complemento>
</cfdi:Comprobante>");

    [Fact]
    public void ReciboTimbrado_SeImprimeConTotalesImporteConLetraYCadenaDelTimbre()
    {
        var html = CfdiNominaRepresentacionImpresa.Render(Cfdi("1234.50"), "UUID-1");

        Assert.Contains("XOJI740919U48", html);
        // TotalPercepciones is printed as currency with a thousands separator.
        Assert.Contains("$1,500.00", html);
        // A total of 1234.50 is written out in Spanish words, with the cents as 50/100 M.N.
        Assert.Contains("MIL DOSCIENTOS TREINTA Y CUATRO PESOS 50/100 M.N.", html);
        // The HTML carries an inline PNG image encoded as a data URI.
        Assert.Contains("data:image/png;base64,", html);
        // RfcProvCertif vacío se omite de la cadena original.
        Assert.Contains("1.1|", html);
        Assert.DoesNotContain("2026-03-15T10:00:00||S", html);
    }

    [Fact]
    public void NetoDeCero_SeEscribeCero()
        => Assert.Contains("CERO PESOS 00/100 M.N.", CfdiNominaRepresentacionImpresa.Render(Cfdi("0"), "UUID-1"));
}

public class NominaVistasTests
{
    [Theory]
    [InlineData("/Modulos/Nomina/Views/Nomina/Index.cshtml")]
    [InlineData("/Modulos/Nomina/Views/NominasSDK/Index.cshtml")]
    [InlineData("/Modulos/Nomina/Views/Finiquito/Index.cshtml")]
    [InlineData("/Modulos/Nomina/Views/Supervisores/Index.cshtml")]
    [InlineData("/Views/Shared/_LayoutEnlace.cshtml")]
    public void LaVistaQueDevuelveLaAccion_EstaCompilada(string ruta)
    {
        // Reads the compiled Razor item identifiers from the assembly that holds NominaSbc.
        var vistas = typeof(NominaSbc).Assembly
            .GetCustomAttributes(typeof(Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute), false)
            .Cast<Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute>()
            .Select(a => a.Identifier);
        Assert.Contains(ruta, vistas);
    }
}
