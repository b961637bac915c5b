/*
 * Tests the controller that serves a browser-extension update manifest and its .crx package from a
 * configured folder. Crear supplies in-memory configuration and an HTTPS request on host
 * erp.local. CarpetaPublicada writes meta.json and the matching .crx into a fresh temp folder. The
 * tests pin that the codebase URL is built from the scheme, host, secret and file name, and that a
 * package is served only for the right secret and the published file name.
 */
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Soporte;

public class ExtensionDistTests
{
    private static ExtensionDistController Crear(string carpeta)
    {
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["SaasLicencia:Cotizador:CarpetaEntrada"] = carpeta,
            ["SaasLicencia:Cotizador:IngestToken"] = " s3cr3t ",
        }).Build();
        var ctx = new DefaultHttpContext();
        ctx.Request.Scheme = "https";
        ctx.Request.Host = new HostString("erp.local");
        return new ExtensionDistController(config) { ControllerContext = new ControllerContext { HttpContext = ctx } };
    }

    private static string CarpetaPublicada()
    {
        var carpeta = Directory.CreateTempSubdirectory("ext-dist").FullName;
        // meta.json gives the appid, version and file name the controller reads; its file entry
        // must match the .crx written on the next line.
        File.WriteAllText(Path.Combine(carpeta, "meta.json"), "{\"id\":\"abcd\",\"version\":\"1.2.3\",\"file\":\"enlace-1.2.3.crx\"}");
        File.WriteAllBytes(Path.Combine(carpeta, "enlace-1.2.3.crx"), new byte[] { 1, 2 });
        return carpeta;
    }

    [Fact]
    public void El_updates_xml_apunta_al_crx_publicado_con_su_version()
    {
        var xml = Assert.IsType<ContentResult>(Crear(CarpetaPublicada()).Updates("s3cr3t"));

        Assert.Contains("appid=\"abcd\"", xml.Content);
        Assert.Contains("codebase=\"https://erp.local/ext/s3cr3t/enlace-1.2.3.crx\" version=\"1.2.3\"", xml.Content);
    }

    [Fact]
    public void Un_secreto_equivocado_o_un_crx_que_no_es_el_publicado_dan_404()
    {
        var ctl = Crear(CarpetaPublicada());

        Assert.IsType<NotFoundResult>(ctl.Updates("otro"));
        Assert.IsType<NotFoundResult>(ctl.Crx("otro", "enlace-1.2.3"));
        // A version that differs from the published file is refused even when the secret is right.
        Assert.IsType<NotFoundResult>(ctl.Crx("s3cr3t", "enlace-1.2.2"));
        Assert.IsType<PhysicalFileResult>(ctl.Crx("s3cr3t", "enlace-1.2.3"));
    }
}
