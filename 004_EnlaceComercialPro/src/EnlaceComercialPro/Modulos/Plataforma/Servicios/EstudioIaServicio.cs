/*
 * Turns a plain-language report request into SQL. It gathers source names, a compact catalog and,
 * if a source was chosen, its columns for the prompt, then asks the model. If the SQL points at
 * another source, it asks once more with that source's columns. The studio service validates the
 * result, and each outcome comes back as an HTTP-style status plus an anonymous payload. A second
 * method asks the studio service to write source descriptions in batches.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using static EnlaceComercialPro.Modulos.Plataforma.Servicios.EnlaceStudioReportService;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed class EstudioIaServicio
{
    private readonly EnlaceStudioReportService _studio;
    private readonly IAIService _ai;
    private readonly IConfiguration _cfg;
    private readonly ILogger<EstudioIaServicio> _logger;

    public EstudioIaServicio(
        EnlaceStudioReportService studio,
        IAIService ai,
        IConfiguration cfg,
        ILogger<EstudioIaServicio> log)
    {
        _studio = studio;
        _ai = ai;
        _cfg = cfg;
        _logger = log;
    }

    private bool IaDisponible => EstudioIa.IaConfigurada(_cfg);

    public async Task<ResultadoEstudio> GenerarSqlAsync(string prompt, string fuente)
    {
        if (string.IsNullOrWhiteSpace(prompt))
        {
            // An empty prompt is rejected with 422 before any AI call.
            return new ResultadoEstudio(422, new { mensaje = "Escribe qué reporte quieres." });
        }
        if (!IaDisponible)
        {
            return new ResultadoEstudio(503, new { ok = false, mensaje = EstudioIa.IaNoConfigurada });
        }

        var tablas = await _studio.NombresFuentesAsync(EstudioIa.MaxTablasEnPrompt);
        var catalogo = await _studio.CatalogoParaPromptAsync(prompt, CatalogoCompactoMax);
        // With no source chosen, no columns are looked up and the prompt gets null for them.
        var columnas = string.IsNullOrWhiteSpace(fuente)
            ? null
            : await _studio.ColumnasDeFuenteAsync(fuente);
        var colsOpt = columnas?.Select(c => c.Nombre).ToList();

        string raw = await _ai.GetCompletionAsync(
            EstudioIa.PromptSistemaSql(catalogo, tablas, fuente, colsOpt, prompt),
            EstudioIa.SystemPromptEstudio);

        // The AI service reports failure as text starting with "ERROR:", which becomes a 502 after
        // being logged.
        if (raw.StartsWith("ERROR:", StringComparison.OrdinalIgnoreCase))
        {
            _logger.LogWarning("Estudio generarSql: IA devolvió error: {Raw}", raw);
            return new ResultadoEstudio(502, new { ok = false, mensaje = "La IA no respondió. Verifica la configuración de IA." });
        }

        string sql = ExtraerSql(raw);
        // A non-null result names a known source other than the chosen one and triggers a single
        // correction round.
        string? alterna = EstudioIa.FuenteAlterna(tablas, sql);
        if (alterna is not null)
        {
            var colsAlt = await _studio.ColumnasDeFuenteAsync(alterna);
            // The correction runs only if that source has columns, and otherwise the first SQL is
            // kept.
            if (colsAlt is { Count: > 0 })
            {
                var corr = await _ai.GetCompletionAsync(
                    EstudioIa.PromptCorreccionSql(alterna, colsAlt.Select(c => c.Nombre), sql, prompt),
                    EstudioIa.SystemPromptCorreccion);
                // A failed correction keeps the first SQL instead of failing the request.
                if (!corr.StartsWith("ERROR:", StringComparison.OrdinalIgnoreCase))
                {
                    sql = ExtraerSql(corr);
                }
            }
        }

        // The status stays 200 even when validation fails, so callers must read ok and razon.
        var (valido, mensaje) = _studio.Validar(sql);
        return new ResultadoEstudio(200, new { ok = valido, sourceText = sql, razon = mensaje });
    }

    public async Task<ResultadoEstudio> GenerarDescripcionesAsync(int? pedidas, int? userId)
    {
        if (!IaDisponible)
        {
            return new ResultadoEstudio(503, new { ok = false, mensaje = EstudioIa.IaNoConfigurada });
        }
        var (generadas, restantes, error) =
            await _studio.GenerarDescripcionesAsync(_ai, pedidas ?? 25, userId);
        // An error message still returns 200, with ok set to false.
        return new ResultadoEstudio(200, new { ok = string.IsNullOrEmpty(error), generadas, restantes, mensaje = error });
    }
}
