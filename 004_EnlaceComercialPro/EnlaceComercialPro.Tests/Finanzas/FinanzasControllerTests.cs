using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The finance API (Controllers/FinanzasController) where it works before the database.</summary>
public class FinanzasControllerTests : IDisposable
{
    private readonly string _docs = Directory.CreateTempSubdirectory("ecp-docs").FullName + Path.DirectorySeparatorChar;

    private FinanzasController Controlador() => new(
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Rutas:DocumentosLorlerel"] = _docs }).Build(),
        null!, null!, NullLogger<FinanzasController>.Instance);

    public void Dispose() => Directory.Delete(_docs, true);

    [Fact]
    public void Ver_archivo_sirve_solo_lo_que_esta_en_la_carpeta_de_documentos()
    {
        var dentro = Path.Combine(_docs, "F-1.pdf");
        File.WriteAllText(dentro, "%PDF-1.4");
        var fuera = Path.Combine(Path.GetDirectoryName(_docs.TrimEnd(Path.DirectorySeparatorChar))!, "fuera-" + Guid.NewGuid() + ".pdf");
        File.WriteAllText(fuera, "%PDF-1.4");
        try
        {
            var ok = Assert.IsType<FileStreamResult>(Controlador().VerArchivo(dentro));
            ok.FileStream.Dispose();
            Assert.IsType<NotFoundResult>(Controlador().VerArchivo(fuera));
            Assert.IsType<NotFoundResult>(Controlador().VerArchivo(Path.Combine(_docs, "..", Path.GetFileName(fuera))));
        }
        finally { File.Delete(fuera); }
    }

    [Fact]
    public async Task Conciliacion_masiva_sin_registros_se_rechaza()
    {
        var r = await Controlador().AplicarConciliacionMasiva(new List<ConciliacionRequest>());

        Assert.IsType<BadRequestObjectResult>(r);
    }
}
