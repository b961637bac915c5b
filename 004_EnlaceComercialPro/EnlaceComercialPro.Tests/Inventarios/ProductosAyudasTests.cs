/*
 * Tests SAT key suggestions from the AI service. IaFija returns a fixed reply and keeps the prompt
 * it received. The tests check how ProductosAyudasServicio.SugerirClaveSatAsync turns the reply
 * into a ResultadoSugerencia and a list of suggestions, and that the product name reaches the
 * prompt unchanged, also when the call comes through InventariosPageController.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Tests.Inventarios;

public class ProductosAyudasTests
{
    private sealed class IaFija(string? respuesta) : IAIService
    {
        /// <summary>
        /// Holds the prompt from the last GetCompletionAsync call.
        /// </summary>
        public string? Prompt;
        public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null) { Prompt = prompt; return Task.FromResult(respuesta!); }
        public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null) => throw new NotSupportedException();
    }

    private static ProductosAyudasServicio Servicio(IAIService ia) =>
        new(null!, ia, NullLogger<ProductosAyudasServicio>.Instance);

    [Fact]
    public async Task LaSugerenciaSatSeLeeDeLaRespuestaDeLaIa()
    {
        // The reply is wrapped in a json code fence, and its second entry has no Clave.
        var ia = new IaFija("```json\n[{\"Clave\":\"31161500\",\"Descripcion\":\"Tornillos\"},{\"Descripcion\":\"sin clave\"}]\n```");

        var (estado, sugerencias) = await Servicio(ia).SugerirClaveSatAsync("Tornillo de acero");

        Assert.Equal(ResultadoSugerencia.Ok, estado);
        // The fence is stripped and the entry without a key is dropped, leaving one suggestion.
        Assert.Equal("31161500", Assert.Single(sugerencias!).Clave);
        Assert.Contains("Tornillo de acero", ia.Prompt);
    }

    [Fact]
    public async Task LaSugerenciaSatRecibeElNombreSinCodificar()
    {
        var ia = new IaFija("[]");
        // A name containing a quote, a slash and an ampersand must reach the prompt exactly as
        // typed, with no encoding.
        await new InventariosPageController(Servicio(ia), NullLogger<InventariosPageController>.Instance).SugerirClaveSat("Tornillo 1/4\" & tuerca");
        Assert.Contains("Tornillo 1/4\" & tuerca", ia.Prompt);
    }

    [Theory]
    [InlineData("Error: cuota agotada", ResultadoSugerencia.IaNoDisponible)]
    [InlineData(null, ResultadoSugerencia.IaNoDisponible)]
    [InlineData("no es json", ResultadoSugerencia.NoInterpretable)]
    public async Task UnaRespuestaInutilNoDaSugerencias(string? respuesta, ResultadoSugerencia esperado)
    {
        var (estado, sugerencias) = await Servicio(new IaFija(respuesta)).SugerirClaveSatAsync("Tornillo");

        Assert.Equal(esperado, estado);
        Assert.Null(sugerencias);
    }
}
