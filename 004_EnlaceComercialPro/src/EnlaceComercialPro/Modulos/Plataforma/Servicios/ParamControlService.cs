/*
 * Writing a versioned parameter section, written from its caller (AsistenciaController.ReglasYPermutas.cs, POST
 * config-manual): the section is stored in NominaConfig.RegionalAutoJson under the request company's
 * scope, where ParametrosControlService.GetInScope (and so CfgManualAsync) reads it, with its
 * questions beside it. How a section is normalized under its collaborated key, how questions are
 * normalized with the active flag and how the collaborated questions are read back show no logic
 * anywhere in the source: compile-only (the values pass as given; the read gives none).
 */
using System.Data;
using System.Text.Json;
using System.Text.Json.Nodes;
using Dapper;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class ParamControlService
{
    /// <summary>Compile-only.</summary>
    public static Task<object?> LeerColaboradasAsync(IDbConnection db, string seccion, HttpContext ctx, string clave)
        => Task.FromResult<object?>(null);

    /// <summary>Compile-only: the section passes as given.</summary>
    public static string NormalizarColaborado(string json, string clave) => json;

    /// <summary>Compile-only: the questions pass as given (null when absent).</summary>
    public static string? NormalizarPreguntasActiva(JsonElement? preguntas, bool activa)
        => preguntas is { ValueKind: not JsonValueKind.Undefined and not JsonValueKind.Null } p ? p.GetRawText() : null;

    /// <summary>
    /// Guarda <paramref name="json"/> como la sección <paramref name="seccion"/> del alcance de la
    /// empresa de la petición (la raíz si no hay empresa) y las preguntas bajo
    /// <paramref name="preguntasParamKey"/> en el mismo alcance.
    /// </summary>
    public static async Task GuardarAsync(HttpContext ctx, IDbConnection db, string seccion, string json, string tipo,
        string clave, string preguntas, string preguntasParamKey)
    {
        var raw = await EnlaceComercialPro.Modulos.Nomina.Servicios.NominaReglasApply.RaModulo(db);
        JsonObject raiz;
        try { raiz = JsonNode.Parse(string.IsNullOrWhiteSpace(raw) ? "{}" : raw) as JsonObject ?? new JsonObject(); }
        catch (JsonException) { raiz = new JsonObject(); }
        var scope = ParametrosControlService.TenantSeccion(ctx, seccion);
        var destino = raiz;
        if (!string.IsNullOrEmpty(scope))
        {
            if (raiz[scope] is not JsonObject s) { s = new JsonObject(); raiz[scope] = s; }
            destino = s;
        }
        destino[seccion] = JsonNode.Parse(json);
        destino[preguntasParamKey] = JsonNode.Parse(preguntas);
        await db.ExecuteAsync("UPDATE NominaConfig SET RegionalAutoJson=@j WHERE Id=1;", new { j = raiz.ToJsonString() });
    }
}
