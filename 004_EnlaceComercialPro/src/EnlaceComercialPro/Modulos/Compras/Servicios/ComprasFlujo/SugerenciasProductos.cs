/*
 * Catalogue suggestions for a draft purchase line (sugerir-productos), joined to the module's own
 * matcher (ProductoSugeridor): candidates by SAT key and words, ranked by its score, and, when a text
 * AI provider is configured, the AI asked which candidate fits the description best.
 */
using System.Text.RegularExpressions;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.Productos;

public static class SugerenciasProductos
{
    /// <summary>
    /// True when a text AI provider is configured according to IaProviderInfo; SugerirAsync asks
    /// the AI only when this holds.
    /// </summary>
    public static bool IaDisponible(IConfiguration config) => IaProviderInfo.TextoDisponible(config);

    public static async Task<(List<object> Candidatos, bool IaSolicitada, string? IaError)> SugerirAsync(
        IAIService aiService, EmbeddingService emb, IConfiguration config, string cs, string descripcion, string claveProdServ,
        string? producto, long productoId, int topCandidatos, bool lineaNatural, long supplierId)
    {
        // The connection is disposed when the method returns, so it stays open through the AI call
        // as well as the candidate query.
        await using var db = new SqlConnection(cs);
        await db.OpenAsync();
        var palabras = ProductoSugeridor.Tokens(descripcion);
        // Candidates come from ProductoSugeridor.CandidatosAsync; the product being edited
        // (productoId) is dropped and each remaining candidate is scored against the description's
        // tokens. The list is then sorted by score, highest first, with the shorter name winning a
        // tie, and cut to topCandidatos, which is raised to at least 1. Example: scores 5 for
        // "Arroz", 5 for "Arroz blanco" and 3 for a third product put "Arroz" first.
        var ranking = (await ProductoSugeridor.CandidatosAsync(db, descripcion, claveProdServ, top: Math.Max(1, topCandidatos)))
            .Where(c => c.ProductID != productoId)
            .Select(c => (c, score: ProductoSugeridor.Puntuar(palabras, c, claveProdServ)))
            .OrderByDescending(x => x.score).ThenBy(x => (x.c.Nombre ?? "").Length)
            .Take(Math.Max(1, topCandidatos)).ToList();

        long? elegidoIa = null; bool iaSolicitada = false; string? iaError = null;
        // With one candidate or none there is nothing to choose between, so the AI is not asked.
        if (ranking.Count > 1 && IaDisponible(config))
        {
            iaSolicitada = true;
            try
            {
                var lista = string.Join("\n", ranking.Select(x => $"{x.c.ProductID}: {x.c.Nombre}"));
                var resp = await aiService.GetCompletionAsync(
                    $"Descripción: {descripcion}\nClave SAT: {claveProdServ}\nCandidatos (id: nombre):\n{lista}\nResponde sólo el id del candidato que más se parece.");
                // The first run of digits in the reply is read as the id, and it counts only if it
                // is one of the ranked ids. Example: "El 42" with 42 listed marks 42, while "7"
                // with 7 not listed sets iaError.
                var m = Regex.Match(resp ?? "", @"\d+");
                if (m.Success && long.TryParse(m.Value, out var id) && ranking.Any(x => x.c.ProductID == id)) elegidoIa = id;
                else iaError = "La IA no eligió un candidato de la lista.";
            }
            catch (Exception ex) { iaError = ex.Message; }
        }

        // confianza comes from ProductoSugeridor.Confianza, using the score, the token count and
        // whether a SAT key was given; sugeridoIA marks the candidate whose id the AI picked.
        var candidatos = ranking.Select(x => (object)new
        {
            productoId = x.c.ProductID,
            clave = x.c.Clave,
            nombre = x.c.Nombre,
            claveSat = x.c.ClaveProdServ,
            confianza = ProductoSugeridor.Confianza(x.score, palabras.Length, !string.IsNullOrEmpty(claveProdServ)),
            sugeridoIA = elegidoIa == x.c.ProductID,
        }).ToList();
        // iaSolicitada stays true once the AI was asked, even when it failed; iaError then carries
        // the reason.
        return (candidatos, iaSolicitada, iaError);
    }
}
