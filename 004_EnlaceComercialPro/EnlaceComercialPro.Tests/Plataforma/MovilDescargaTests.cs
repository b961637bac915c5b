using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using Microsoft.AspNetCore.Mvc;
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

        Assert.IsType<NotFoundObjectResult>(c.Descargar("descargas/app.apk"));
        File.WriteAllText(Path.Combine(carpeta, "app.apk"), "x");
        File.WriteAllText(Path.Combine(carpeta, "version.json"), "{\"versionCode\":3,\"versionName\":\"1.2\",\"file\":\"app.apk\"}");

        var r = Assert.IsType<PhysicalFileResult>(c.Descargar("descargas/app.apk"));
        Assert.Equal(Path.Combine(carpeta, "app.apk"), r.FileName);
        Assert.Contains("1.2", r.FileDownloadName);
        Assert.IsType<NotFoundObjectResult>(c.Descargar("otra/app.apk"));
    }
}
