/*
 * Validates and assembles SQL fragments for a bulk price change to the product catalog, and serves
 * the Matrix (variant parent) endpoints. ValidarMasivo rejects bad requests; the Build* helpers
 * then compose a filter WHERE, a rounded new-price expression, and a WHERE that keeps only rows
 * where that expression yields a value. All of them bind the value through an @val parameter
 * supplied by the caller. CanonMasivo and TokenMasivo turn the normalized request plus the
 * affected-row total into an HMAC token, so a later step can require the same operation and count.
 * The Matrix endpoints list attributes with their values, write a product's attribute slots to two
 * tables in one transaction, and expand its matriz_Id keys into a priced breakdown.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Administracion.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Globalization;
using System.Security.Claims;
using System.Text.Json;
using System.Security.Cryptography;
using EnlaceSuite.Shared.Client.Contabilidad;
using EnlaceSuite.Shared.Client.Empresa;
using EnlaceSuite.Shared.Client.Inventarios;
using EnlaceComercialPro.Modulos.Empresa.Services;
using EnlaceComercialPro.Modulos.Contabilidad.Services;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        // ===== Actualización masiva de precios (Catálogo de Productos) =====

        // Validación en el límite del sistema.
        private static void ValidarMasivo(MasivoPreciosReq req)
        {
            // Null checks run first because every later rule reads req.Filtro or req fields.
            if (req == null) throw new ArgumentException("Request vacío.");
            if (req.Filtro == null) throw new ArgumentException("El filtro es obligatorio.");
            // A null Operacion becomes an empty string, which fails the allowed-set check below.
            var op = (req.Operacion ?? "").ToLowerInvariant();
            if (op != "incremento" && op != "descuento" && op != "fijo" && op != "ajuste_manual" && op != "ajuste_tipo")
                throw new ArgumentException("Operación inválida. Use incremento, descuento, fijo, ajuste_manual o ajuste_tipo: " + req.Operacion);
            // Any column name outside the allowed set collapses to "", meaning the general (all
            // prices) mode, rather than failing.
            var campo = ValidarCampo(req.Campo);                    // "" | Precio | Precio_BK | Precio2..4
            // Precio_BK is accepted only with incremento or fijo; descuento, ajuste_manual and
            // ajuste_tipo are rejected for it.
            if (campo == "Precio_BK" && op != "incremento" && op != "fijo") throw new ArgumentException("Precio_BK solo se puede actualizar en modo Ajustar (no con incremento/descuento/fijo ni por tipo).");
            // By-customer-type adjustments can only target Precio3, which then copies the
            // product's Precio.
            if (op == "ajuste_tipo" && campo != "Precio3") throw new ArgumentException("En precios por tipo de cliente el campo debe ser Precio3 (Mayoreo nativo).");
            if (op == "ajuste_manual" && campo != "Precio") throw new ArgumentException("COSTO EXACTO fija el Precio (Costo) del producto: el campo debe ser Precio, no un precio público.");
            // The percent is checked as given, inclusive at both ends: 1 and 5000 pass, 0.5 and
            // 5001 fail.
            if ((op == "incremento" || op == "descuento") && (req.Valor < 1 || req.Valor > 5000)) // %
                throw new ArgumentException("El % debe estar entre 1 y 5,000 y tener máximo 5 decimales.");
            // Zero is allowed as a fixed price; only negatives are refused.
            if (op == "fijo" && req.Valor < 0) throw new ArgumentException("El precio fijo no puede ser negativo.");
            // An empty filter would touch the whole catalog, so it needs the explicit
            // ConfirmarTodos flag.
            if (FiltroMasivoVacio(req.Filtro) && !req.ConfirmarTodos)
                throw new ArgumentException("Filtro vacío: confirma explícitamente 'afectar todo el catálogo'.");
        }

        /// <summary>
        /// The filter is empty when category and type are blank and no ID is positive; for example
        /// IDs [0, -3] count as empty here.
        /// </summary>
        private static bool FiltroMasivoVacio(MasivoPreciosFiltro f)
            => (f.Categoria == null || f.Categoria.Trim().Length == 0)
            && (f.Tipo == null || f.Tipo.Trim().Length == 0)
            && (f.IDs == null || !f.IDs.Any(i => i > 0));

        // Solo estos precios del producto son modificables.
        private static string ValidarCampo(string campo)
            => (campo ?? "").Trim() switch
            {
                "Precio" => "Precio",
                "Precio2" => "Precio2",
                "Precio3" => "Precio3",
                "Precio4" => "Precio4",
                "Precio_BK" => "Precio_BK",
                _ => ""   // "" = general (todos)
            };

        // Expresión del nuevo precio según Operacion.
        private static string BuildExprNuevoPrecio(MasivoPreciosReq req)
        {
            // The column name is the whitelisted value from ValidarCampo, so it is concatenated
            // into the SQL text directly.
            var campo = ValidarCampo(req.Campo);
            // Each case returns only the expression; @val must be bound by whoever runs the
            // statement. ajuste_tipo ignores @val and copies the Precio column.
            return ((req.Operacion ?? "").ToLowerInvariant()) switch
            {
                "incremento" => campo + " * (1 + @val)",   // +%
                "descuento"  => campo + " * (1 - @val)",   // -%
                "fijo"       => "@val",
                "ajuste_manual" => "@val",                  // COSTO EXACTO: importe exacto al Precio (Costo)
                "ajuste_tipo"   => "Precio",                // el campo toma el Precio del producto
                _ => throw new ArgumentException("Operación inválida (use incremento, descuento, fijo, ajuste_manual o ajuste_tipo).")
            };
        }

        // Precio a escribir: el calculado, redondeado a 2 decimales.
        private static string BuildExprEscrita(MasivoPreciosReq req)
            => "ROUND(" + BuildExprNuevoPrecio(req) + ",2)";

        // WHERE alcanzable para la fórmula: el del filtro, con el precio a escribir no nulo.
        private static string BuildWhereValido(MasivoPreciosReq req, string where)
        {
            // Rows where the computed price is NULL, for example when the source column is NULL,
            // are left out of the scope.
            var valido = where + " AND " + BuildExprEscrita(req) + " IS NOT NULL";
            // For descuento the extra condition makes the WHERE match no row at all once @val
            // reaches 100.
            if ((req.Operacion ?? "").ToLowerInvariant() == "descuento")
                valido = valido + " AND @val < 100";
            return valido;
        }

        // Token de ejecución: el HMAC ata los parámetros canónicos de la operación al total de productos afectados.
        private string CanonMasivo(MasivoPreciosReq req)
        {
            // The uppercased connection string serves as the company part of the canon, so a token
            // from one database does not match another.
            var cliKeyC = (_connectionString ?? "").ToUpperInvariant();
            // A null filter is canonized as an empty one, so canon building does not throw before
            // validation.
            var f = req.Filtro ?? new MasivoPreciosFiltro();
            // Normalization makes equivalent requests hash alike: IDs [5,3,5,0] become [3,5], text
            // is trimmed, and Valor uses invariant format with up to 5 decimals, so 1.123456
            // becomes "1.12346". Property order is fixed by the anonymous type.
            return JsonSerializer.Serialize(new
            {
                empresa = cliKeyC, usuario = (User.Identity?.Name ?? "").ToUpperInvariant(),
                categoria = (f.Categoria ?? "").Trim(), tipo = (f.Tipo ?? "").Trim(),
                ids = (f.IDs ?? new()).Where(i => i > 0).Distinct().OrderBy(i => i).ToArray(),
                soloDisponibles = f.SoloDisponibles, campo = ValidarCampo(req.Campo), operacion = (req.Operacion ?? "").ToLowerInvariant(),
                valor = req.Valor.ToString("0.#####", CultureInfo.InvariantCulture), confirmarTodos = req.ConfirmarTodos
            });
        }
        /// <summary>
        /// The token changes if any canonical field or the affected total changes, so a preview
        /// token with total 120 fails once the scope holds 121 rows.
        /// </summary>
        private static string TokenMasivo(string canon, int total)
        {
            using var h = new HMACSHA256(_masivoHmacKey);
            // The total is appended after a "|" separator in invariant culture; the hash is
            // returned as uppercase hex.
            return Convert.ToHexString(h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(canon + "|" + total.ToString(CultureInfo.InvariantCulture))));
        }

        // WHERE filtrado sobre las columnas del catálogo (Tabla_Productos), sin depender del SDK.
        // Solo productos disponibles para venta (isAvailableForSale = 'N' se excluye).
        // ProductType = el tipo ya convertido a número.
        private static (string where, object parametros) BuildWhereMasivo(MasivoPreciosFiltro f)
        {
            // Same rule as ValidarMasivo, repeated because this method can be called on its own.
            if (f == null) throw new ArgumentException("El filtro es obligatorio.");
            // Products with a NULL availability flag are treated as available; only explicit 'N'
            // is excluded.
            var conds = new List<string> { "ISNULL(isAvailableForSale,'S')='S'" };
            if (f.SoloDisponibles) conds.Add("ISNULL(isCommercialized,'S')='S'");
            // The category is bound as @categoria and used with LIKE, so any wildcard characters
            // in it take effect.
            if (!string.IsNullOrWhiteSpace(f.Categoria)) conds.Add("Category1 LIKE @categoria");
            if (!string.IsNullOrWhiteSpace(f.Tipo))
            {
                // Tipo must parse as an integer; only the parsed number is inlined, so the raw
                // text never reaches the SQL.
                if (!int.TryParse(f.Tipo, out var tipoParam)) throw new ArgumentException($"'{f.Tipo}' no es un tipo de producto válido (use 1=Producto, 2=Servicio).");
                conds.Add("ProductType = " + tipoParam);
            }
            if (f.IDs != null && f.IDs.Count > 0)
            {
                // Only positive, distinct IDs remain; a list holding only zeros or negatives
                // throws here instead of widening the scope.
                var ids = f.IDs.Where(i => i > 0).Distinct().ToList();
                if (ids.Count == 0) throw new ArgumentException("La selección de IDs está vacía o solo trae valores no válidos: sin productos no se afecta nada.");
                conds.Add("ID_Producto IN (" + string.Join(",", ids) + ")");
            }
            // The returned object carries both values, but only categoria appears as a parameter
            // in the WHERE because the type is inlined.
            return (string.Join(" AND ", conds), new { categoria = f.Categoria ?? "", tipo = f.Tipo ?? "" });
        }
        // ================================================================
        // MATRIX — CATÁLOGO / CONFIGURACIÓN (autónomo, sin SDK)
        // Un producto es Matrix cuando tiene atributos cargados en
        // Tabla_Caracteristicas_extensiones (FKAtributo1..5). Para volverlo Matrix se
        // eligen hasta 5 atributos en orden, cada uno con sus valores (Tabla_Atributos
        // lista los valores posibles), y se marca el producto como padre
        // (isFatherMatrix='S' + matriz_Id).
        // ================================================================
        [HttpGet("matrix-catalogos")]
        public async Task<IActionResult> MatrixCatalogos()
        {
            try
            {
                // The ejercicio comes from a config column and falls back to 1 when the column is
                // NULL or the config row is missing.
                var ejRow = await ConsultarUnoAsync(@"SELECT ISNULL(exportador_cve_tipo_factor,1) AS ejercicio FROM Tabla_Configuracion WHERE config=1");
                var ejercicio = Convert.ToInt64(ejRow?["ejercicio"] ?? 1L);

                // anio/ciclo VIGENTES: anio = exportador_ejercicio (año corriente, p. ej. 2026), ciclo = ordinario 1.
                var anioRow = await ConsultarUnoAsync(
                    @"SELECT TOP 1 exportador_ejercicio FROM Tabla_Configuracion WHERE config=1");
                // The default year falls back to the current server year when no configured value
                // exists.
                var anio = Convert.ToInt64(anioRow?["exportador_ejercicio"] ?? DateTime.Now.Year);

                // Only active attributes of the current ejercicio are listed, ordered by name.
                var atributos = await ConsultarEnLocalAsync(
                    $@"SELECT CAST(ID_Atributo AS BIGINT) AS id, Nombre FROM Tabla_Atributos
                       WHERE estatus = 1 AND FKEjercicio = {ejercicio} ORDER BY Nombre");

                // Values are loaded with one query per attribute and kept by attribute id for the
                // response below.
                var valoresPorAtributo = new Dictionary<long, object[]>();
                foreach (var at in atributos)
                {
                    var id = Convert.ToInt64(at["id"] ?? 0L);
                    var rows = await ConsultarEnLocalAsync($@"
                        SELECT CAST(item AS BIGINT) AS id, CAST(valor AS varchar(100)) AS nombre
                        FROM Tabla_Atributos_Valores
                        WHERE Id_Atributo = {id} AND activo = 1 AND elimina = 0 ORDER BY valor");
                    // Each value is shaped as {id, nombre}; a NULL value name becomes "".
                    valoresPorAtributo[id] = rows.Select(r => new
                    {
                        id = Convert.ToInt64(r["id"] ?? 0L),
                        nombre = r["nombre"]?.ToString() ?? ""
                    }).Cast<object>().ToArray();
                }

                // Attributes that have no active values still appear, with an empty valores array;
                // the cycle default is always 1.
                return Ok(new
                {
                    atributos = atributos.Select(r => new
                    {
                        id = Convert.ToInt64(r["id"] ?? 0L),
                        nombre = r["Nombre"]?.ToString() ?? "",
                        valores = valoresPorAtributo.TryGetValue(Convert.ToInt64(r["id"] ?? 0L), out var v) ? v : Array.Empty<object>()
                    }).ToArray(),
                anioDefault = anio,
                cicloDefault = 1
                });
            }
            catch (Exception ex)
            {
                // Every failure, including SQL errors, is returned as 400 with the exception
                // message.
                return BadRequest(new { error = ex.Message });
            }
        }

        [HttpPost("matrix-config/{id:long}")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ConfigurarMatrix(long id, [FromBody] MatrixConfigReq req)
        {
            try
            {
                // Between 1 and 5 attributes are required because the tables hold exactly five
                // slots, FKAtributo1..5.
                if (req == null || req.Atributos == null || req.Atributos.Length == 0 || req.Atributos.Length > 5)
                    throw new ArgumentException("Elige de 1 a 5 atributos.");

                // El matriz_Id (las llaves de atributo concatenadas) puede exceder la columna original → se amplía a nvarchar(200).
                await EnsureMatrizIdWideAsync();

                // List order is preserved, so the first chosen attribute goes to FKAtributo1, the
                // second to FKAtributo2, and so on.
                var lista = new List<long>();
                foreach (var aidStr in req.Atributos)
                {
                    // Each entry must parse as a positive long; "0", "-2" or "abc" reject the
                    // whole request.
                    if (!long.TryParse(aidStr, out var a) || a <= 0)
                        throw new ArgumentException("Atributo inválido.");
                    // Repeats are refused, so the same attribute cannot occupy two slots.
                    if (lista.Contains(a))
                        throw new ArgumentException("No se puede repetir el mismo atributo.");
                    lista.Add(a);
                }

                // Builds one COL_LENGTH probe for each slot column, aliased with that column's
                // name.
                var fkExists = Enumerable.Range(1, 5).Select(n => $"SELECT COL_LENGTH(@t,'FKAtributo{n}')").ToArray();
                var diagRow = await ConsultarUnoAsync($"SELECT {string.Join(",", fkExists.Select((_, i) => $"[FKAtributo{i + 1}] = ({fkExists[i]})"))} FROM Tabla_ParametrosReglas WHERE 1=2");
                // Counts the slot columns whose probe returned a value; with none found, the
                // request fails before anything is written.
                var fkDisp = 0;
                for (var i = 1; i <= 5 && diagRow != null; i++)
                {
                    if (diagRow[$"FKAtributo{i}"] != null && diagRow[$"FKAtributo{i}"] != DBNull.Value) fkDisp++;
                }
                if (fkDisp == 0)
                    throw new Exception("No se encuentran las columnas FKAtributo1-5 en Tabla_Parametrosreglas — no es un catálogo Matrix válido en este SDK.");

                // Reads the current matriz_Id before the write so the log can show the previous
                // state.
                var preRow = await ConsultarUnoAsync(
                    $"SELECT isFatherMatrix, matriz_Id FROM Tabla_ProductMatrix WHERE listingProductId = {id}");
                var preAhora = preRow?["matriz_Id"]?.ToString() ?? "";

                await using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();
                // Both updates share one transaction, so the parent flag and the attribute slots
                // change together or not at all.
                await using var tx = cn.BeginTransaction();
                try
                {
                    await using var cT = new SqlCommand("UPDATE Tabla_ProductMatrix SET isFatherMatrix='S', matriz_Id=@ids, FKAtributo1=@a1, FKAtributo2=@a2, FKAtributo3=@a3, FKAtributo4=@a4, FKAtributo5=@a5 WHERE listingProductId=@op_id AND superlev_id=@sl", cn, tx)
                        { CommandTimeout = 60 };
                    // matriz_Id stores the chosen ids joined by commas, for example [7,3] gives
                    // "7,3".
                    cT.Parameters.Add("@ids", System.Data.SqlDbType.NVarChar, 200).Value = string.Join(",", lista);
                    for (var i = 0; i < lista.Count; i++) cT.Parameters.Add($"@a{i + 1}", System.Data.SqlDbType.Int).Value = lista[i];
                    // Unused slots are written as NULL, so choosing 2 attributes clears
                    // FKAtributo3..5 from any earlier configuration.
                    for (var j = lista.Count + 1; j <= 5; j++) cT.Parameters.Add($"@a{j}", System.Data.SqlDbType.Int).Value = DBNull.Value;
                    cT.Parameters.Add("@op_id", System.Data.SqlDbType.Int).Value = (int)id;
                    // The update is limited to the current Empresa, so a matching product id from
                    // another company is not touched.
                    cT.Parameters.Add("@sl", System.Data.SqlDbType.Int).Value = (int)Empresa;
                    await cT.ExecuteNonQueryAsync();

                    // The extension table receives the same slot values, keyed by the product's
                    // foreign-key column.
                    await using var cP = new SqlCommand("UPDATE Tabla_Caracteristicas_extensiones SET FKAtributo1=@a1, FKAtributo2=@a2, FKAtributo3=@a3, FKAtributo4=@a4, FKAtributo5=@a5 WHERE listingProductId_FK=@id2 AND superlev_id=@sl2", cn, tx)
                        { CommandTimeout = 60 };
                    for (var i = 0; i < lista.Count; i++) cP.Parameters.Add($"@a{i + 1}", System.Data.SqlDbType.Int).Value = lista[i];
                    for (var j = lista.Count + 1; j <= 5; j++) cP.Parameters.Add($"@a{j}", System.Data.SqlDbType.Int).Value = DBNull.Value;
                    cP.Parameters.Add("@id2", System.Data.SqlDbType.Int).Value = (int)id;
                    cP.Parameters.Add("@sl2", System.Data.SqlDbType.Int).Value = (int)Empresa;
                    await cP.ExecuteNonQueryAsync();

                    tx.Commit();
                }
                catch
                {
                    // On any failure the transaction is rolled back and the error rethrown, which
                    // the outer catch turns into a 400.
                    tx.Rollback();
                    throw;
                }

                // Re-reads after the commit so the log records the value actually stored.
                var postRow = await ConsultarUnoAsync(
                    $"SELECT isFatherMatrix, matriz_Id FROM Tabla_ProductMatrix WHERE listingProductId = {id}");
                var postAhora = postRow?["matriz_Id"]?.ToString() ?? "";

                await RegistrarBitacoraManufacturaAsync(_connectionString,
                    "CONFIG_MATRIX", id, User.Identity?.Name,
                    $"Atributos: [{string.Join(",", lista)}] · antes: {(preAhora == "" ? "(no era Matrix)" : preAhora)} · ahora: {postAhora}");

                // The response returns the chosen ids in slot order with an empty variant list.
                return Ok(new
                {
                    ok = true,
                    id,
                    atributos = lista,
                    atributosDropdowns = new[]
                    {
                        new { T = "PRODUCTO PADRE MATRIZ", K = "Tabla_ProductMatrix", C = "isFatherMatrix", Vd = "S", Vh = "" },
                        new { T = "ID ATRIBUTOS", K = "Tabla_ProductMatrix", C = "matriz_Id", Vd = "", Vh = "" },
                    },
                    variantes = Array.Empty<object>()
                });
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = ex.Message });
            }
        }

        [HttpGet("matrix-variantes/{id:long}")]
        public async Task<IActionResult> MatrixVariantes(long id)
        {
            try
            {
                // matriz_Id concatena las llaves del catálogo separadas por "-"; se resuelve
                // el costo y el nombre de cada llave contra el catálogo de valores.
                var preRow = await ConsultarUnoAsync(
                    $"SELECT isFatherMatrix, matriz_Id FROM Tabla_ProductMatrix WHERE listingProductId = {id}");
                // A product without a matriz_Id is not a Matrix parent, so an empty breakdown is
                // returned.
                var matrizId = preRow?["matriz_Id"]?.ToString() ?? "";
                if (string.IsNullOrWhiteSpace(matrizId))
                    return Ok(new { ok = true, id, variantes = Array.Empty<object>(), total = 0, desglose = Array.Empty<object>() });

                // El catálogo de valores se lee de la configuración del mapa de precios.
                var mp = DataBaseConfigController.LeerConfigMapaPrecios(_connectionString ?? "");
                // Keys are split on "-", trimmed and stripped of empty pieces: "A- B--C" gives
                // ["A","B","C"].
                var llaves = matrizId.Split('-', StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToArray();
                // A missing catalog is parsed as an empty JSON object, so names stay blank and
                // costs come only from ResolverCostoLlave.
                var catJson = string.IsNullOrWhiteSpace(mp.CatalogoValores) ? "{}" : mp.CatalogoValores;
                var valToNom = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // Malformed catalog JSON is swallowed; the breakdown then shows blank names
                // instead of failing the request.
                try
                {
                    using var catDoc = System.Text.Json.JsonDocument.Parse(catJson);
                    // Only object entries with a "desc" property supply names; lookups ignore
                    // case.
                    foreach (var kv in catDoc.RootElement.EnumerateObject())
                        if (kv.Value.ValueKind == System.Text.Json.JsonValueKind.Object && kv.Value.TryGetProperty("desc", out var descProp))
                            valToNom[kv.Name] = descProp.GetString()?.Trim() ?? "";
                }
                catch { }
                // The breakdown holds one entry per key, in matriz_Id order, each with its
                // resolved cost and name.
                var desglose = new List<object>(llaves.Length);
                foreach (var k in llaves)
                    desglose.Add(new { clave = k, costo = EnlaceCatalogo.ResolverCostoLlave(k, catJson), nombre = valToNom.TryGetValue(k, out var n) ? n : "" });

                // Cruce determinista: una fila de variantes por cada primera llave, sin escritura.
                var n1 = llaves.Length > 0 ? llaves[0] : "";
                // With keys [A,B,C] this yields the parent row "A-" costed by A, then children
                // "A-B" and "A-C" costed by their own key, named "descA-descB" when descriptions
                // exist. A single key yields one parent row, and a matriz_Id made only of dashes
                // yields one row with an empty key.
                var variantes = llaves.Length <= 1
                    ? new List<object> { new { llave = n1, nombre = n1, costo = EnlaceCatalogo.ResolverCostoLlave(n1, catJson), padre = true, sufijo = "" } }
                    : new List<object> { new { llave = $"{n1}-", nombre = $"{n1}-", costo = EnlaceCatalogo.ResolverCostoLlave(n1, catJson), padre = true, sufijo = "" } }
                      .Concat(llaves[1..].Select(lj => (object)new
                          { llave = $"{n1}-{lj}", nombre = $"{(valToNom.TryGetValue(n1, out var a) ? a : n1)}-{(valToNom.TryGetValue(lj, out var b) ? b : lj)}", costo = EnlaceCatalogo.ResolverCostoLlave(lj, catJson), padre = false, sufijo = lj })).ToList();

                // The total equals the number of variant rows, including the parent row.
                return Ok(new { ok = true, id, variantes, total = variantes.Count, desglose });
            }
            catch (Exception ex)
            {
                return BadRequest(new { error = ex.Message });
            }
        }

        /// <summary>
        /// The lower bound is inclusive and the upper bound exclusive: 1 passes, 4999.99 passes,
        /// and 5000 fails.
        /// </summary>
        internal static bool PctValido(decimal p)
            => p >= 1 && p < 5000;

        public class EliminarMasivoReq
        {
            /// <summary>
            /// Defaults to an empty array, so a request body without Ids binds to zero items rather
            /// than null.
            /// </summary>
            public long[] Ids { get; set; } = new long[0];
        }

        /// <summary>
        /// The defaults make a new product a type-1 item available for sale unless the body says
        /// otherwise.
        /// </summary>
        public class GeneralReq
        {
            public string? ProductName { get; set; }
            public string? ProductKey { get; set; }
            public string? ProductDescription { get; set; }
            public string? BarCode { get; set; }
            public string? Category1 { get; set; }
            public string? Category2 { get; set; }
            public string? Category3 { get; set; }
            public string? Category4 { get; set; }
            public long ProductTypeID { get; set; } = 1;
            public bool ProductIsService { get; set; }
            public bool AvailableForSale { get; set; } = true;
            public bool CanSaleNegative { get; set; }
            public string? ClaveProdServ { get; set; }
            public string? ClaveUnidad { get; set; }
            public string? Unit { get; set; }
            public string? SKUCode { get; set; }
            public string? GTIN { get; set; }
        }
    }
}
