/*
 * Checks the anonymous APK download. The controller reads its folder from Plataforma:DistMovil and
 * serves only the file that version.json names, and only for a ticket under descargas/. The second
 * test matches the action's route template to prove that the ticket parameter captures a value
 * containing a slash.
 */
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Routing;
using Microsoft.AspNetCore.Routing.Template;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The anonymous app download: only a descargas/ ticket, only the package version.json names.</summary>
public class MovilDescargaTests
{
    [Fact]
    public void Entrega_el_paquete_publicado_y_rechaza_otros_tickets()
    {
        var carpeta = Directory.CreateTempSubdirectory().FullName;
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Plataforma:DistMovil"] = carpeta }).Build();
        var c = new MovilDescargaController(cfg);

        // Before anything is published, the same ticket gets NotFound.
        Assert.IsType<NotFoundObjectResult>(c.Descargar("descargas/app.apk"));
        File.WriteAllText(Path.Combine(carpeta, "app.apk"), "x");
        File.WriteAllText(Path.Combine(carpeta, "version.json"), "{\"versionCode\":3,\"versionName\":\"1.2\",\"file\":\"app.apk\"}");

        // The physical path must be the file inside the configured folder, and the download name
        // must include the versionName.
        var r = Assert.IsType<PhysicalFileResult>(c.Descargar("descargas/app.apk"));
        Assert.Equal(Path.Combine(carpeta, "app.apk"), r.FileName);
        Assert.Contains("1.2", r.FileDownloadName);
        // A ticket outside descargas/ is refused even though the package now exists.
        Assert.IsType<NotFoundObjectResult>(c.Descargar("otra/app.apk"));
    }

    [Fact]
    public void La_ruta_de_descarga_recibe_el_ticket_con_su_diagonal()
    {
        var ruta = typeof(MovilDescargaController).GetMethod(nameof(MovilDescargaController.Descargar))!
            .GetCustomAttributes(typeof(HttpGetAttribute), false).Cast<HttpGetAttribute>().Single().Template!;
        var valores = new RouteValueDictionary();

        // The leading slash is trimmed before parsing. The match proves that the ticket parameter
        // keeps the slash inside its value.
        Assert.True(new TemplateMatcher(TemplateParser.Parse(ruta.TrimStart('/')), new RouteValueDictionary()).TryMatch("/movil/apk/descargas/ab12", valores));
        Assert.Equal("descargas/ab12", valores["ticket"]);
    }
}
