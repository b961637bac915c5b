/*
 * Tests the CPQ upload action and the file-based CPQ registry. A shared helper builds the import
 * controller with a null logger and two null dependencies. The registry test writes real files
 * into the internal submissions directory and removes them in a finally block.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Nomina.Controllers;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Nomina;

internal static class ImportFitPrueba
{
    /// <summary>
    /// The two middle dependencies are null, so only actions that return before touching them can
    /// be driven through this helper.
    /// </summary>
    internal static ImportFitController Crear(EnlaceComercialPro.Modulos.Plataforma.Servicios.INominaCompanyContext empresa) =>
        new(NullLogger<ImportFitController>.Instance, null!, null!, empresa);
}

public class ImportFitCpqTests
{
    /// <summary>
    /// Wraps text as an uploaded form file under the field name "file".
    /// </summary>
    private static IFormFile Fichero(string nombre, string texto)
    {
        var bytes = Encoding.UTF8.GetBytes(texto);
        return new FormFile(new MemoryStream(bytes), 0, bytes.Length, "file", nombre);
    }

    [Fact]
    public void CpqSubir_RechazaSinFicheroYLoQueNoEsUnEnvio()
    {
        var c = ImportFitPrueba.Crear(null!);
        Assert.Contains("No he recibido ningun fichero.", ((ContentResult)c.CpqSubir(null)).Content);
        // A text file named notes is refused as not being a CPQ submission.
        Assert.Contains("Ese fichero no es un envio CPQ.", ((ContentResult)c.CpqSubir(Fichero("notas.txt", "hola"))).Content);
    }

    [Fact]
    public void CpqRegistro_RegistraElExportConSusTablasYConservaElFichero_YRechazaUnXmlRoto()
    {
        // A GUID in the name keeps concurrent runs from colliding in the shared directory.
        var id = "prueba_" + Guid.NewGuid().ToString("N");
        var ruta = Path.Combine(CpqRegistroDatos.DirEnviosInternos(), id + ".xml");
        File.WriteAllText(ruta, "<export><EMPLEADOS/><MOVIMIENTOS/></export>");
        var roto = Path.Combine(CpqRegistroDatos.DirEnviosInternos(), id + "_roto.xml");
        File.WriteAllText(roto, "<export>");
        try
        {
            // A null return means the export was registered; its table names then become readable.
            Assert.Null(CpqRegistroDatos.RegistrarDeFichero(ruta, out _));
            Assert.Contains("MOVIMIENTOS", CpqRegistroDatos.LeerTablasFit());
            // Opening by id and extension returns the stored path and the file name.
            Assert.True(CpqRegistroDatos.AbrirFicheroEnvio(id, "xml", out var abierta, out var nombre));
            Assert.Equal((ruta, id + ".xml"), (abierta, nombre));
            // The truncated XML returns an error and a non-empty detail.
            Assert.NotNull(CpqRegistroDatos.RegistrarDeFichero(roto, out var detalle));
            Assert.NotEmpty(detalle);
        }
        finally { File.Delete(ruta); File.Delete(roto); }
    }
}
