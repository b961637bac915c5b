/*
 * Tests the guards of the work-center document controller. LeerSeguro must return only files
 * inside the given company's folder under the configured root. Subir must reject bad uploads
 * before touching the connection accessor, whose GetConexionIBC throws.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class CentrosDocumentosTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    /// <summary>
    /// Only the root folder is configured; LeerSeguro resolves company folders against it.
    /// </summary>
    private static IConfiguration Config(string raiz) =>
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Rutas:ArchivosCentrosDocumentos"] = raiz }).Build();

    [Fact]
    public void Solo_se_sirve_un_archivo_que_queda_bajo_la_carpeta_de_la_empresa()
    {
        var raiz = Directory.CreateTempSubdirectory().FullName;
        var dentro = Path.Combine(raiz, "emp01", "2026-01", "a.pdf");
        var otra = Path.Combine(raiz, "emp02", "2026-01", "b.pdf");
        // Creates one file per company folder, so the out-of-bounds cases point at files that
        // really exist.
        foreach (var f in new[] { dentro, otra }) { Directory.CreateDirectory(Path.GetDirectoryName(f)!); File.WriteAllBytes(f, new byte[] { 1 }); }
        var cfg = Config(raiz);

        Assert.NotNull(CentrosDocumentosController.LeerSeguro(cfg, "emp01", dentro));
        Assert.Null(CentrosDocumentosController.LeerSeguro(cfg, "emp01", otra));
        // This path starts in emp01 but climbs out with '..', so it must be judged after
        // resolution and refused like the direct path.
        Assert.Null(CentrosDocumentosController.LeerSeguro(cfg, "emp01", Path.Combine(raiz, "emp01", "..", "emp02", "2026-01", "b.pdf")));
        // A '..' slug would lift the company folder to the root's parent, and it must not widen
        // what can be read.
        Assert.Null(CentrosDocumentosController.LeerSeguro(cfg, "..", otra));
    }

    [Fact]
    public async Task Un_archivo_que_no_es_pdf_ni_imagen_se_rechaza_antes_de_la_base()
    {
        var c = new CentrosDocumentosController(new SinBase(), Config(Path.GetTempPath()), NullLogger<CentrosDocumentosController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity("t")) } } };
        var datos = "hola"u8.ToArray();
        // The file is named .pdf and declared application/pdf, but its bytes are plain text, so
        // only a content check can reject it.
        var archivo = new FormFile(new MemoryStream(datos), 0, datos.Length, "archivo", "nota.pdf") { Headers = new HeaderDictionary(), ContentType = "application/pdf" };

        Assert.IsType<BadRequestObjectResult>(await c.Subir(archivo, "2026-01", 0, "caratula", null));
        // The second call also uses a one-digit month in the period, and it must still end in 400
        // without reaching the database.
        Assert.IsType<BadRequestObjectResult>(await c.Subir(archivo, "2026-1", 0, "caratula", null));
    }
}
