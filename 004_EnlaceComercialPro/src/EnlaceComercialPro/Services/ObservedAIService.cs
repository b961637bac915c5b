/*
 * Written from its registration (AddPlataformaNucleo wraps the chosen AI client in it) and from the
 * AI usage page, which reads conl_IaUso (IaUsoDatos): every call to the wrapped client is passed on
 * unchanged and then written to conl_IaUso with its provider, model, estimated tokens (four
 * characters each, as EmbeddingService estimates), cost (IaModelos.Tarifa) and outcome. Writing is
 * best-effort: without company 1's connection or the table, the call still answers.
 */
using System.Diagnostics;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public sealed class ObservedAIService(IAIService servicio, IConfiguration cfg, ILogger<ObservedAIService> log) : IAIService
{
    public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null)
        => Observar("texto", prompt, systemPrompt, () => servicio.GetCompletionAsync(prompt, systemPrompt), r => r);

    public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null)
        => Observar("estructurado", prompt, systemPrompt, () => servicio.GetStructuredCompletionAsync<T>(prompt, systemPrompt), r => JsonSerializer.Serialize(r));

    public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
        => Observar("vision", prompt, systemPrompt, () => servicio.GetVisionCompletionAsync(prompt, imageBytes, mimeType, systemPrompt), r => r);

    /// <summary>Provider and configured model of the wrapped client.</summary>
    internal (string Proveedor, string? Modelo) Origen => servicio switch
    {
        GroqService => (IaConstantes.Proveedor_Groq, cfg["Groq:Model"]),
        GeminiService => (IaConstantes.Proveedor_Gemini, cfg["Gemini:Model"]),
        ClaudeService => (IaConstantes.Proveedor_Claude, cfg["Anthropic:ModelName"]),
        _ => (servicio.GetType().Name, null),
    };

    private async Task<T> Observar<T>(string feature, string prompt, string? systemPrompt, Func<Task<T>> llamada, Func<T, string?> salida)
    {
        var entrada = (prompt?.Length ?? 0) + (systemPrompt?.Length ?? 0);
        var reloj = Stopwatch.StartNew();
        T r;
        try { r = await llamada(); }
        catch
        {
            await RegistrarAsync(feature, entrada, 0, false);
            throw;
        }
        await RegistrarAsync(feature, entrada, salida(r)?.Length ?? 0, true);
        return r;
    }

    private async Task RegistrarAsync(string feature, int charsEntrada, int charsSalida, bool exito)
    {
        try
        {
            var cs = ConexionHelper.ResolverPorEmpresa(cfg, empresaId: 1);
            if (string.IsNullOrWhiteSpace(cs)) return;
            var (proveedor, modelo) = Origen;
            int tokEntrada = charsEntrada / 4, tokSalida = charsSalida / 4;
            var tarifa = IaModelos.Tarifa(proveedor, modelo);
            var costo = tarifa is { } t ? (decimal)((tokEntrada * t.EntradaPorMillon + tokSalida * t.SalidaPorMillon) / 1_000_000.0) : 0m;
            await using var db = new SqlConnection(cs);
            await db.ExecuteAsync(
                "INSERT INTO conl_IaUso (Fecha, Feature, Proveedor, Modelo, TokensEntrada, TokensSalida, TokensTotales, CostoUSD, Exito) " +
                "VALUES (GETUTCDATE(), @feature, @proveedor, @modelo, @tokEntrada, @tokSalida, @total, @costo, @exito)",
                new { feature, proveedor, modelo, tokEntrada, tokSalida, total = tokEntrada + tokSalida, costo, exito });
        }
        catch (Exception ex) { log.LogDebug(ex, "Registro de uso de IA no escrito"); }
    }
}
