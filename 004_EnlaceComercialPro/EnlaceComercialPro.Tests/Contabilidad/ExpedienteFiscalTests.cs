/*
 * Tests the company's fiscal document file. CumplimientoFiscalController validates the status and
 * type of a document. ExpedienteFiscalServicio saves a PDF into a folder tree and registers it,
 * reads a document's conclusion, and looks up a company's fiscal connection. Controlador passes
 * null for two dependencies, so its tests pass only when the rejection comes before those
 * dependencies are used.
 */
using EnlaceComercialPro.Modulos.Contabilidad.Controllers;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class ExpedienteFiscalTests
{
    private static CumplimientoFiscalController Controlador()
        => new(new ConfigurationBuilder().Build(), null!, NullLogger<CumplimientoFiscalController>.Instance, null!);

    [Fact]
    public async Task EstatusDocumento_EstatusDesconocido_SeRechazaSinTocarLaBase()
    {
        // "aprobado" is not an accepted status for the "opinion-sat" type.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador().EstatusDocumentoFiscal(1, 2025, 3, "opinion-sat", "aprobado"));
        Assert.Contains("Estatus inválido", r.Value!.ToString());
    }

    [Fact]
    public async Task EstatusDocumento_TipoFueraDelCatalogo_SeRechaza()
    {
        // "factura" is not in the document type catalog, even with a valid status.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador().EstatusDocumentoFiscal(1, 2025, 3, "factura", "vigente"));
        Assert.Contains("Tipo de documento inválido", r.Value!.ToString());
    }

    [Fact]
    public async Task GuardarEnExpediente_SiElRegistroFalla_BorraElPdfEscritoYRelanza()
    {
        // A unique temporary root keeps runs apart; the finally block removes it.
        var raiz = Path.Combine(Path.GetTempPath(), "expfiscal-" + Guid.NewGuid().ToString("N"));
        string? clasificado = null;
        try
        {
            // The connection text is not valid, so the registration step throws. The classifier
            // callback records the path, checks the file exists when it is called, and returns a
            // positive conclusion.
            await Assert.ThrowsAnyAsync<Exception>(() => ExpedienteFiscalServicio.GuardarEnExpedienteAsync(
                "no es una cadena de conexión", raiz, "EMPRESA", 0, 2025, 3, "opinion-sat", [0x25, 0x50, 0x44, 0x46, 0x2D], "prueba",
                ruta => { clasificado = ruta; Assert.True(File.Exists(ruta)); return Task.FromResult<(string, string?, DateTime?)>(("SentidoPositivo", null, null)); },
                NullLogger.Instance));

            Assert.NotNull(clasificado);
            // The file is written under root/contabilidad/arbol/company/year/month before it is
            // classified.
            Assert.StartsWith(Path.Combine(raiz, "contabilidad", "arbol", "EMPRESA", "2025", "3"), clasificado);
            // After the registration fails, the PDF written earlier must no longer exist.
            Assert.False(File.Exists(clasificado));
        }
        finally { if (Directory.Exists(raiz)) Directory.Delete(raiz, true); }
    }

    [Fact]
    public async Task ValidarDocumento_PdfIlegibleSinVision_ConstanciaYOpinionCaenEnSuRegla()
    {
        var ruta = Path.GetTempFileName();
        try
        {
            File.WriteAllText(ruta, "no es pdf");
            var cfg = new ConfigurationBuilder().Build();

            // The file is plain text and no vision service is passed, so reading fails and each
            // document type falls back to its own conclusion and message.
            var constancia = await ExpedienteFiscalServicio.ValidarDocumentoAsync(ruta, "constancia-fiscal", "AAA010101AAA", cfg, null!, NullLogger.Instance);
            var opinion = await ExpedienteFiscalServicio.ValidarDocumentoAsync(ruta, "opinion-sat", "AAA010101AAA", cfg, null!, NullLogger.Instance);

            Assert.Equal(("RazonRfcSinAlta", "Error al leer constancia"), (constancia.Conclusion, constancia.Dato));
            Assert.Equal(("SentidoNegativo", "Error al leer opinión"), (opinion.Conclusion, opinion.Dato));
        }
        finally { File.Delete(ruta); }
    }

    [Fact]
    public async Task BaseFiscalDeLaEmpresa_SinPrefijoContable_SeRechazaSinConectar()
    {
        // The company ID has no accounting prefix, so ArgumentException is expected. The
        // unreachable server and one-second timeout keep a stray connection short.
        await Assert.ThrowsAsync<ArgumentException>(() =>
            ExpedienteFiscalServicio.ObtenerConnStrJusDeEmpresaAsync("Server=127.0.0.1,1;Database=x;Connect Timeout=1", "EMPRESA1"));
    }
}
