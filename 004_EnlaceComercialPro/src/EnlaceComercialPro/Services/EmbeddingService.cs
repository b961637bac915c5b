/*
 * Turns product names into fixed-size vectors through a batch embedding endpoint, stores them per
 * product and model in SQL Server, and ranks catalogue products by cosine similarity to query
 * texts. Searches embed the query, then compare it against every stored vector for the configured
 * model, which are read once and kept in the memory cache per tenant catalogue. Indexing embeds
 * only the active products that have no vector for the current model, upserts the new ones, and
 * then drops the cached vectors so the next search reloads them. Every batch call, whether it
 * succeeds or fails, writes one usage row with an estimated token count and cost to a separate log
 * database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using System.Net.Http;
using System.Text.Json;

namespace EnlaceComercialPro.Services
{
    /// Embeddings semánticos para productos.
    /// Genera vectores con gemini-embedding-001 (768 dims) y los
    /// guarda en dbo.tbl_ia_productos_embedding (Model, Vector, Dim, UpdatedAt).
    public class EmbeddingService
    {
        private readonly IConnectionStringAccessor _cs;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _cfg;
        private readonly IMemoryCache _cache;
        private readonly HttpClient _http;
        private readonly ILogger<EmbeddingService> _log;

        /// <summary>
        /// The catalogue name is appended to this base so that tenants sharing one process never
        /// read each other's cached vectors.
        /// </summary>
        private const string CACHE_KEY_BASE = "ia:emb:vectores";

        // Clave de cache por tenant (catálogo de la conexión)
        private string CACHE_KEY
        {
            get
            {
                // If the connection string cannot be parsed, every tenant falls back to the same
                // unsuffixed key.
                try { return CACHE_KEY_BASE + ":" + new SqlConnectionStringBuilder(_cs.GetConexionIBC()).InitialCatalog; }
                catch { return CACHE_KEY_BASE; }
            }
        }

        public EmbeddingService(IConnectionStringAccessor cs, Microsoft.Extensions.Configuration.IConfiguration cfg,
                               IMemoryCache cache, HttpClient http, ILogger<EmbeddingService> log)
        {
            _cs = cs; _cfg = cfg; _cache = cache; _http = http; _log = log;
        }

        private string ApiKey => (_cfg["Ia:ApiKey"] ?? "").Trim();
        private string ModelEmb => (_cfg["Ia:ModelEmb"] ?? "gemini-embedding-001").Trim();
        /// <summary>
        /// An empty or whitespace-only key disables every public operation here, and they return
        /// empty results instead of calling out.
        /// </summary>
        public bool Disponible => !string.IsNullOrEmpty(ApiKey);

        // ── Búsqueda semántica por lote ─
        public async Task<List<List<(long, double)>>> BuscarLoteAsync(List<string> textos, int topK = 1)
        {
            // One empty list is created per input text up front, so the result always has the same
            // count as the input, and a failed text keeps its empty slot.
            var resultado = (textos ?? new List<string>()).Select(_ => new List<(long, double)>()).ToList();
            if (!Disponible || textos == null || textos.Count == 0) return resultado;

            var vecsBase = await EmbedBatchAsync(textos);
            var conocidos = await CargarVectoresAsync();
            // With no stored vectors there is nothing to rank, so the texts embedded on the line
            // above are discarded.
            if (conocidos.Count == 0) return resultado;

            for (int i = 0; i < textos.Count; i++)
            {
                // Index i of the embeddings lines up with textos[i] because EmbedBatchAsync pads
                // failed batches with nulls; the bounds check only guards a shorter list.
                var q = i < vecsBase.Count ? vecsBase[i] : null;
                if (q != null)
                    resultado[i] = conocidos.Select(x => (x.ProductID, Coseno(q, x.Vec)))
                                            .OrderByDescending(t => t.Item2).Take(topK).ToList();
            }
            return resultado;
        }

        // ── Embeddings por lote (Gemini batchEmbedContents) ──────
        public async Task<List<float[]>> EmbedBatchAsync(List<string> textos)
        {
            // Returns one entry per input text in input order, where a null entry marks a text
            // whose batch failed.
            var resultado = new List<float[]>();
            if (!Disponible || textos == null || textos.Count == 0) return resultado;

            var apiKey = ApiKey;
            var model = ModelEmb;

            // Gemini acepta hasta 100 requests por batchEmbedContents
            const int tamBatch = 100;
            // With 250 texts, the offsets are 0, 100 and 200, which sends requests of 100, 100 and
            // 50 texts with a one-second pause before the second and third.
            for (int offset = 0; offset < textos.Count; offset += tamBatch)
            {
                var lote = textos.Skip(offset).Take(tamBatch).ToList();
                var sw = System.Diagnostics.Stopwatch.StartNew();
                // Counts only the characters actually sent after the 8000-character cut, and this
                // sum drives the logged token and cost estimate.
                int chars = lote.Sum(x => Math.Min((x ?? "").Length, 8000));
                try
                {
                    var url = $"https://generativelanguage.googleapis.com/v1beta/models/{model}:batchEmbedContents?key={apiKey}";
                    // Null texts are sent as empty strings, and each request asks for 768 output
                    // dimensions so that stored and query vectors share one length.
                    var requests = lote.Select(t => new
                    {
                        model = $"models/{model}",
                        content = new { parts = new[] { new { text = (t ?? "").Length > 8000 ? (t ?? "").Substring(0, 8000) : (t ?? "") } } },
                        outputDimensionality = 768
                    }).ToArray();
                    var payloadStr = JsonSerializer.Serialize(new { requests });

                    // Pausa entre lotes
                    if (offset > 0) await Task.Delay(1000);

                    // Reintento con backoff ante 429 (cuota) / 503 / 500
                    HttpResponseMessage resp = null;
                    string body = "";
                    // Up to three attempts are made; after a 429, 500 or 503 it waits 800 ms and
                    // then 1600 ms, and a third failure falls through to the error branch below.
                    for (int intento = 0; intento < 3; intento++)
                    {
                        // A new StringContent is built on each attempt because the content object
                        // is not reused across posts.
                        var content = new StringContent(payloadStr, System.Text.Encoding.UTF8, "application/json");
                        resp = await _http.PostAsync(url, content);
                        body = await resp.Content.ReadAsStringAsync();
                        if (resp.StatusCode != System.Net.HttpStatusCode.TooManyRequests &&
                            (int)resp.StatusCode != 503 && (int)resp.StatusCode != 500) break;
                        if (intento == 2) break;   // último intento: deja pasar la falla → nulls
                        await Task.Delay((int)(Math.Pow(2, intento) * 800));
                    }

                    // A non-success response adds one null per text in the batch and logs the call
                    // as failed with its status code, then moves on to the next batch.
                    if (resp == null || !resp.IsSuccessStatusCode)
                    {
                        // The response body is cut to 400 characters so that large error pages do
                        // not flood the log.
                        _log.LogWarning("Batch Gemini {c}: {b}", resp?.StatusCode, body.Length > 400 ? body.Substring(0, 400) : body);
                        for (int k = 0; k < lote.Count; k++) resultado.Add(null);
                        await LogLlamadaAsync(model, chars, sw.ElapsedMilliseconds, false, $"HTTP {(int)(resp?.StatusCode ?? 0)}");
                        continue;
                    }

                    using var doc = JsonDocument.Parse(body);
                    var embObjs = doc.RootElement.GetProperty("embeddings").EnumerateArray();
                    // Vectors are appended in the order of the response array, which is taken to
                    // match the order of the requests.
                    foreach (var embObj in embObjs)
                    {
                        var valores = embObj.GetProperty("values").EnumerateArray()
                                           .Select(v => (float)v.GetDouble()).ToArray();
                        resultado.Add(valores);
                    }
                    await LogLlamadaAsync(model, chars, sw.ElapsedMilliseconds, true, null);
                }
                catch (Exception ex)
                {
                    // Parse errors, missing properties and network failures all end here, and the
                    // whole batch becomes nulls, just as with an HTTP failure.
                    _log.LogWarning(ex, "Embedding batch error");
                    // rellena con nulls para mantener paridad de conteo
                    for (int k = 0; k < lote.Count; k++) resultado.Add(null);
                    await LogLlamadaAsync(model, chars, sw.ElapsedMilliseconds, false, "excepción");
                }
            }
            return resultado;
        }

        /// <summary>
        /// Writes to the database named by Ia:ConexionErp, not the tenant database, does nothing
        /// when that setting is blank, and swallows its own errors so that logging never breaks
        /// embedding.
        /// </summary>
        private async Task LogLlamadaAsync(string model, int chars, long ms, bool ok, string? err)
        {
            try
            {
                var erpEmb = _cfg["Ia:ConexionErp"];
                if (string.IsNullOrWhiteSpace(erpEmb)) return;
                string tenant = null;
                try { tenant = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(_cs.GetConexionIBC()).InitialCatalog; } catch { }

                // Tokens are estimated at four characters each: 10,000 characters gives 2,500
                // tokens, and with a price entry found the cost is 2,500 / 1,000,000 times its
                // first value.
                var tokensEstimados = chars / 4;
                decimal costo = 0m;
                var pr = PricingIa.Buscar("gemini", model);
                if (pr.HasValue)
                    costo = (decimal)(tokensEstimados / 1_000_000.0 * pr.Value.Item1);

                using var conn = new Microsoft.Data.SqlClient.SqlConnection(erpEmb);
                await conn.ExecuteAsync(
                    "INSERT INTO dbo.tbl_ia_uso_log (Modelo, Proveedor, Tenant, InputChars, OutputChars, TokensInputEst, TokensOutputEst, CostoUsdEst, DurMs, Exitoso, TipoMensaje, ErrorMsg) " +
                    "VALUES (@m, 'gemini', @empresa, @pc, 0, @ti, 0, @cost, @ms, @ok, 'embedding', @err)",
                    new { m = model, pc = chars, ti = tokensEstimados, cost = costo, ms = (int)Math.Min(ms, int.MaxValue), ok, err, empresa = tenant });
            }
            catch (Exception ex) { _log.LogWarning(ex, "Log embedding uso falló"); }
        }

        // ── Embedding de un solo texto ─
        public async Task<float[]> EmbedAsync(string texto)
        {
            var lista = await EmbedBatchAsync(new List<string> { texto });
            // A null result means the API is unavailable or the call failed.
            return lista.Count > 0 ? lista[0] : null;
        }

        // ── Indexación de productos pendientes ─
        public async Task<(int total, int indexados, int saltados, int pendientes)> ReindexarAsync(int max = 500)
        {
            if (!Disponible) return (0, 0, 0, 0);
            using var conn = new SqlConnection(_cs.GetConexionIBC());
            var totalReal = await conn.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM dbo.tbl_productos_erp WHERE ISNULL(Anulado,0)=0");

            var modelActual = ModelEmb;
            var existentes = await conn.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM dbo.tbl_ia_productos_embedding WHERE Model = @modelo",
                new { modelo = modelActual });

            // Productos sin embedding para este modelo
            var faltan = await conn.QueryAsync<ProductoRow>(
                "SELECT TOP(@max) ProductID, Nombre FROM dbo.tbl_productos_erp WHERE ISNULL(Anulado,0)=0 " +
                "AND NOT EXISTS (SELECT 1 FROM dbo.tbl_ia_productos_embedding e WHERE e.ProductID = tbl_productos_erp.ProductID AND e.Model = @modelo) " +
                "ORDER BY ProductID", new { max, modelo = modelActual });

            int indexados = 0;
            var listaFaltan = faltan.ToList();
            // When nothing is missing, the counts come straight from the database and the run
            // count is zero.
            if (listaFaltan.Count <= 0) return (totalReal, existentes, 0, Math.Max(0, totalReal - existentes));

            var textos = listaFaltan.Select(p => p.Nombre).ToList();

            // Genera embeddings vía EmbedBatchAsync (Gemini batchEmbedContents, 100 por request)
            var embeddings = await EmbedBatchAsync(textos);

            // Stops at the shorter of the two lists, and a failed text is skipped here and left
            // for a later run.
            for (int j = 0; j < listaFaltan.Count && j < embeddings.Count; j++)
            {
                var p = listaFaltan[j];
                var vec = embeddings[j];
                if (vec == null || vec.Length == 0) continue;

                // The hash covers the full name, while the stored text is cut to 400 characters.
                var hash = System.Security.Cryptography.SHA256.HashData(
                    System.Text.Encoding.UTF8.GetBytes(p.Nombre));
                await conn.ExecuteAsync(
                    "EXEC dbo.sp_ia_producto_embed_upsert @id, @txt, @hash, @vec, @dim, @model",
                    new
                    {
                        id = p.ProductID,
                        txt = p.Nombre.Length > 400 ? p.Nombre.Substring(0, 400) : p.Nombre,
                        hash = hash,
                        vec = AFloatTo(vec),
                        dim = vec.Length,
                        model = modelActual
                    });
                // Counts only upserts that completed; a failing EXEC throws out of the method
                // before the cache is cleared.
                indexados++;
            }

            // Invalida el cache de vectores para que se recarguen
            _cache.Remove(CACHE_KEY);

            // Example: with 1000 active products, 600 already indexed and 300 added now, this
            // returns (1000, 900, 300, 100).
            return (totalReal, existentes + indexados, indexados,
                    Math.Max(0, totalReal - (existentes + indexados)));
        }

        // ── Estado de la indexación ──────────────────────
        public async Task<(int total, int indexados, DateTime? ultimaActualizacion)> EstadoAsync()
        {
            using var conn = new SqlConnection(_cs.GetConexionIBC());
            var total = await conn.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM dbo.tbl_productos_erp WHERE ISNULL(Anulado,0)=0");
            var indexados = await conn.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM dbo.tbl_ia_productos_embedding WHERE Model = @m",
                new { m = ModelEmb });
            var ultima = await conn.ExecuteScalarAsync<DateTime?>(
                "SELECT MAX(UpdatedAt) FROM dbo.tbl_ia_productos_embedding WHERE Model = @m",
                new { m = ModelEmb });
            return (total, indexados, ultima);
        }

        // ── Similitud semántica ─
        public async Task<List<(long ProductID, double Score)>> BuscarSimilaresAsync(string texto, int topK = 5)
        {
            // Blank text returns an empty list without calling the API.
            if (!Disponible || string.IsNullOrWhiteSpace(texto)) return new();
            var vecQ = await EmbedAsync(texto);
            if (vecQ == null) return new();

            var conocidos = await CargarVectoresAsync();
            // Scores range from -1 to 1, and stored vectors whose length differs from the query
            // score 0 under Coseno.
            return conocidos.Select(x => (x.ProductID, Coseno(vecQ, x.Vec)))
                             .OrderByDescending(t => t.Item2)
                             .Take(topK).Select(t => (t.Item1, t.Item2)).ToList();
        }

        // Cache de vectores desde SQL (evita SELECT por cada mensaje)
        private async Task<List<(long ProductID, float[] Vec)>> CargarVectoresAsync()
        {
            // The value is cached per tenant key, and a cached empty list still counts as a hit.
            if (_cache.TryGetValue(CACHE_KEY, out List<(long, float[])> cached) && cached != null)
                return cached;

            var vecs = new List<(long, float[])>();
            try
            {
                using var conn = new SqlConnection(_cs.GetConexionIBC());
                var rows = await conn.QueryAsync<VectorRow>(
                    @"SELECT ProductID, Vector FROM dbo.tbl_ia_productos_embedding
                      WHERE Model = @m
                      ORDER BY UpdatedAt DESC",
                    new { m = ModelEmb });
                // Rows with a null Vector are left out; the order by UpdatedAt only sets the list
                // order, and ranking re-sorts by score.
                foreach (var r in rows)
                    if (r.Vector != null) vecs.Add((r.ProductID, BytesToFloat(r.Vector)));
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Error cargando vectores semánticos");
                return vecs;
            }

            // Cache 1 h; ReindexarAsync lo invalida
            _cache.Set(CACHE_KEY, vecs, TimeSpan.FromHours(1));
            return vecs;
        }

        /// <summary>
        /// Copies the raw in-memory bytes of the floats, 4 per value, so a 768-value vector becomes
        /// 3072 bytes; BytesToFloat reverses this layout.
        /// </summary>
        private static byte[] AFloatTo(float[] v)
        {
            var b = new byte[v.Length * 4];
            Buffer.BlockCopy(v, 0, b, 0, b.Length);
            return b;
        }

        /// <summary>
        /// Gives b.Length / 4 floats, so 3072 bytes become 768 values.
        /// </summary>
        private static float[] BytesToFloat(byte[] b)
        {
            var v = new float[b.Length / 4];
            Buffer.BlockCopy(b, 0, v, 0, b.Length);
            return v;
        }

        /// <summary>
        /// Cosine similarity, computed in double precision: the dot product divided by the product
        /// of both norms.
        /// </summary>
        private static double Coseno(float[] a, float[] b)
        {
            // Vectors of different lengths cannot be compared, so they get a neutral score of 0
            // instead of throwing.
            if (a.Length != b.Length) return 0;
            double dot = 0, na = 0, nb = 0;
            for (int i = 0; i < a.Length; i++) { dot += a[i] * b[i]; na += a[i] * a[i]; nb += b[i] * b[i]; }
            // A zero vector has no direction, so 0 is returned instead of dividing by zero.
            return na == 0 || nb == 0 ? 0 : dot / (Math.Sqrt(na) * Math.Sqrt(nb));
        }

        /// <summary>
        /// Dapper maps the ProductID and Nombre columns of the pending-products query onto this
        /// row.
        /// </summary>
        private class ProductoRow
        {
            public long ProductID { get; set; }
            public string Nombre { get; set; } = "";
        }

        /// <summary>
        /// Holds the raw varbinary column, which BytesToFloat turns into a vector.
        /// </summary>
        private class VectorRow
        {
            public long ProductID { get; set; }
            public byte[] Vector { get; set; }
        }
    }
}
