/*
 * Tests VisionExtraer, which sends an uploaded image to the IAIService taken from the request
 * services and turns the reply into product lines. VisionFija returns a fixed reply and counts its
 * calls, and Imagen wraps bytes as a form file with a chosen content type. The cases cover a
 * fenced JSON reply with a quantity written as a word and an empty name, a file whose content does
 * not match its declared image type, and a reply that is not JSON.
 */
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidosVisionTests
{
    private sealed class VisionFija(string respuesta) : IAIService
    {
        public int Llamadas;
        public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null) { Llamadas++; return Task.FromResult(respuesta); }
    }

    /// <summary>
    /// The constructor gets null dependencies, so the fake can be reached only through
    /// RequestServices.
    /// </summary>
    private static PedidosController Controlador(IAIService ia) =>
        new(null!, new ConfigurationBuilder().Build(), null!, null!, null!, null!, NullLogger<PedidosController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = new ServiceCollection().AddSingleton(ia).BuildServiceProvider() } }
        };

    private static IFormFile Imagen(byte[] bytes, string mime) =>
        new FormFile(new MemoryStream(bytes), 0, bytes.Length, "imagen", "foto") { Headers = new HeaderDictionary(), ContentType = mime };

    private static JsonElement Cuerpo(IActionResult r) => JsonSerializer.SerializeToElement(((ObjectResult)r).Value);

    [Fact]
    public async Task LasPartidasDeUnaFotoSeLeenDeLaRespuestaDeLaIa()
    {
        // Of three items, the first keeps quantity 3, the second's word "dos" becomes 1, and the
        // one with an empty name is dropped, which leaves two products.
        var ia = new VisionFija("```json\n[{\"nombre\":\"CAMARON 21/25\",\"cantidad\":3,\"unidad\":\"KG\"},{\"nombre\":\"BLUEBERRY\",\"cantidad\":\"dos\"},{\"nombre\":\"\"}]\n```");
        var png = new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A };

        var r = await Controlador(ia).VisionExtraer(Imagen(png, "image/png"), 5);

        var productos = Cuerpo(Assert.IsType<OkObjectResult>(r)).GetProperty("productos").EnumerateArray().ToList();
        Assert.Equal(2, productos.Count);
        Assert.Equal(3m, productos[0].GetProperty("cantidad").GetDecimal());
        Assert.Equal(1m, productos[1].GetProperty("cantidad").GetDecimal());
    }

    [Fact]
    public async Task UnArchivoRenombradoSeRechazaSinLlamarALaIa()
    {
        var ia = new VisionFija("[]");

        // Text sent as image/jpeg fails the content check, and Llamadas stays at 0.
        var r = await Controlador(ia).VisionExtraer(Imagen(Encoding.ASCII.GetBytes("%PDF-1.7 no imagen"), "image/jpeg"));

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal(0, ia.Llamadas);
    }

    [Fact]
    public async Task UnaRespuestaQueNoEsJsonDaUn502()
    {
        // A plain-language reply that is not JSON is answered with 502 rather than 400 or 500.
        var r = await Controlador(new VisionFija("no pude leer la imagen")).VisionExtraer(Imagen(new byte[] { 0xFF, 0xD8, 0xFF, 0xE0 }, "image/jpeg"));

        Assert.Equal(502, Assert.IsType<ObjectResult>(r).StatusCode);
    }
}
