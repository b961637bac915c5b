/*
 * Handles a POST that imports client product rows into the catalogue inside one SQL transaction.
 * It first rejects empty or oversized requests. It then reads existing codes, tax settings,
 * currencies and categories. Each row is either merged into its single existing product when
 * updating is enabled, or validated and inserted as a new product, and missing categories are
 * created along the way. After commit it writes a summary log entry plus capped per-product
 * entries, and returns counts and warnings.
 */
using System.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public partial class ProductosSDKController : ControllerBase
{
    /// <summary>
    /// Importa productos de RegistroPro y enlaza con la ficha existente por su ProductKey.
    /// Con actualizar=false solo inserta los que no existen.
    /// Con actualizar=true ademas actualiza los que existen.
    /// </summary>
    [NonAction] // POST importar is served by the fuller spreadsheet import of ProductosSDKController.ImportacionPrevia.cs
    [HttpPost("importar")]
    public async Task<IActionResult> ImportarRegistroPro([FromBody] ImportEjecutarReq req)
    {
        // A null body, null list or zero rows returns 400 before any connection is opened.
        if (req?.Rows == null || req.Rows.Count == 0)
            return BadRequest(new { ok = false, error = "No hay filas para importar" });

        // The size limit is also checked before touching the database, so an oversized request
        // never opens a transaction.
        if (req.Rows.Count > ImportRow.MaxRows)
            return BadRequest(new { ok = false, error = $"El maximo por importacion son {ImportRow.MaxRows} productos" });

        try
        {
            // Every query and write below receives this transaction, so a rollback undoes inserts,
            // updates and newly created categories together.
            using var cn = await SqlConnectionFactory.OpenAsync(_connectionString);
            using var tx = (SqlTransaction)await cn.BeginTransactionAsync();
            try
            {
                // Productos ya existentes (una consulta).
                var existentes = await ImportadorRegistro.ConsultarExistentesAsync(cn,
                    req.Rows.Select(r => r.ProductKey)
                            .Where(k => !string.IsNullOrWhiteSpace(k))
                            .Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
                    tx);
                // ResolverFila runs on every row before taxes, currencies and merges are loaded,
                // so all later steps see rows after it has run.
                foreach (var r in req.Rows)
                    ImportadorRegistro.ResolverFila(r);
                var imp = await ImpuestosEmpresa.CargarAsync(cn, tx);

                var divisas = await ImportadorRegistro.MapaDivisasAsync(cn, tx);

                // When updating is off, the empty dictionary means no row gets a merge result, and
                // every row goes down the insert path.
                var actualesPorKey = (req.Actualizar
                    ? await ImportadorRegistro.ConsultarActualesPorKeyAsync(cn,
                        existentes.ToList(), tx, true)
                    : new Dictionary<string, List<ProductoImportActual>>(StringComparer.OrdinalIgnoreCase));

                var resPorFila = new Dictionary<ImportRow, ResultadoActualizacion>();
                foreach (var row in req.Rows)
                {
                    // A merge result is built only when exactly one current product matches the
                    // key; with none or several, the row gets no entry and is reported as skipped
                    // later.
                    if (!string.IsNullOrWhiteSpace(row.ProductKey)
                        && actualesPorKey.TryGetValue(row.ProductKey, out var actuales) && actuales.Count == 1)
                        resPorFila[row] = ImportadorRegistro.FusionarCambios(row, actuales[0], imp, divisas);
                }

                // Code usage is checked for both the raw rows and the merged results, so
                // validating an update also sees the codes its combined values would use.
                var (usadosEnFichas, usadosEnOtrasTablas) =
                    await ProductoCrudHelpers.CodigosUsadosEnTablasAsync(cn,
                        req.Rows.Concat(resPorFila.Values.Select(c => c.Combinado)), tx);

                var actualizados = 0; var sinCambios = 0;
                var bitacora = new List<(long ProductID, string Codigo, List<CambioImport> Cambios)>();

                var divisaPorDefecto = await ImportadorRegistro.DivisaPorDefectoAsync(cn, tx);
                var categorias2 = await ImportadorRegistro.Categorias2ExistentesAsync(cn, tx);
                var categorias1 = await ImportadorRegistro.Categorias1ExistentesAsync(cn, tx);

                // Both paths share this case-insensitive set, so the first row with a code wins;
                // "abc" after "ABC" counts as a repeat.
                var codigosVistos = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                var errores = new List<string>();
                var insertados = 0; var saltados = 0;
                var nuevosCodigos = new List<string>();
                var altas = new List<(long ProductID, string Codigo, string Nombre)>();

                foreach (var row in req.Rows)
                {
                    if (req.Actualizar && !string.IsNullOrWhiteSpace(row.ProductKey) && existentes.Contains(row.ProductKey))
                    {
                        if (!codigosVistos.Add(row.ProductKey))
                        {
                            saltados++;
                            // Warnings stop at MaxAdvertencias, but saltados keeps counting, so
                            // the returned list can be shorter than the skipped count.
                            if (errores.Count < ImportScope.MaxAdvertencias)
                                errores.Add(row.ProductKey + ": la importacion repite el codigo; solo importa el primer producto");
                            continue;
                        }

                        if (!resPorFila.TryGetValue(row, out var resCambio))
                        {
                            saltados++;
                            if (errores.Count < ImportScope.MaxAdvertencias)
                                errores.Add(row.ProductKey + ": " +
                                    (!actualesPorKey.TryGetValue(row.ProductKey, out var yaExiste) || yaExiste.Count <= 1
                                        ? "no se ha encontrado el producto que actualizar"
                                        : $"hay {yaExiste.Count} productos distintos con este codigo; no se puede decidir cual corregir"));
                            continue;
                        }

                        // A merge error takes priority; the combined row is validated only when
                        // FusionarCambios reported none.
                        var errAct = resCambio.Error ?? ImportadorRegistro.ValidarFila(
                            resCambio.Combinado, usadosEnFichas, usadosEnOtrasTablas, imp, divisas);
                        if (errAct != null)
                        {
                            saltados++;
                            if (errores.Count < ImportScope.MaxAdvertencias)
                                errores.Add(row.ProductKey + ": no se actualiza: " + errAct);
                            continue;
                        }

                        // A row whose merge produced no changes is counted as unchanged, with no
                        // write and no log entry.
                        if (resCambio.Cambios.Count == 0)
                        {
                            sinCambios++;
                            continue;
                        }

                        // Index 0 is the only product, because resPorFila entries exist only for
                        // keys with exactly one match.
                        var productId = actualesPorKey[row.ProductKey][0].ProductID;
                        await ImportadorRegistro.AplicarActualizacionAsync(cn, tx, productId, resCambio.Set);

                        // Categories are created only when the update sets them and the name is
                        // not already known; HashSet.Add returns false for known names, so each
                        // new name is created once per import.
                        if (resCambio.Set.TryGetValue("Category1", out var valorCat1))
                        {
                            var cat1 = valorCat1 as string;
                            if (!string.IsNullOrEmpty(cat1) && categorias1.Add(cat1))
                                await ImportadorRegistro.CrearCategoria1Async(cn, tx, cat1);
                        }
                        if (resCambio.Set.TryGetValue("Category2", out var valorCat2))
                        {
                            var cat2 = valorCat2 as string;
                            if (!string.IsNullOrEmpty(cat2) && categorias2.Add(cat2))
                                await ImportadorRegistro.CrearCategoria2Async(cn, tx, cat2);
                        }

                        // Successful updates are kept for per-product change logging after commit.
                        actualizados++;
                        bitacora.Add((productId, row.ProductKey, resCambio.Cambios));
                        continue;
                    }

                    // On the insert path validation comes before the duplicate check, so an
                    // invalid first row does not claim its code and a later valid row with that
                    // code can still be inserted.
                    var err = ImportadorRegistro.ValidarFila(row, usadosEnFichas, usadosEnOtrasTablas, imp, divisas);
                    if (err != null)
                    {
                        saltados++;
                        if (errores.Count < ImportScope.MaxAdvertencias)
                            errores.Add(row.ProductKey + ": " + err);
                        continue;
                    }

                    if (!codigosVistos.Add(row.ProductKey))
                    {
                        saltados++;
                        if (errores.Count < ImportScope.MaxAdvertencias)
                            errores.Add(row.ProductKey + ": la importacion repite el codigo; solo importa el primer producto");
                        continue;
                    }

                    // The code is claimed before this check, so when updating is off, a second row
                    // for an existing code is reported as a repeat rather than as existing.
                    if (existentes.Contains(row.ProductKey))
                    {
                        saltados++;
                        if (errores.Count < ImportScope.MaxAdvertencias)
                            errores.Add(row.ProductKey + ": el producto ya existe; activa actualizar para modificarlo");
                        continue;
                    }

                    // ValidarFila already ran with the same tax settings, and its resolved pair is
                    // passed to the insert as its two tax arguments.
                    var iva = imp.Resolver(row.IVA).Value;

                    var category1 = (row.Category1 ?? "").Trim();
                    if (category1.Length > 0 && categorias1.Add(category1))
                        await ImportadorRegistro.CrearCategoria1Async(cn, tx, category1);

                    var category2 = (row.Category2 ?? "").Trim();
                    if (category2.Length > 0 && categorias2.Add(category2))
                        await ImportadorRegistro.CrearCategoria2Async(cn, tx, category2);

                    var divisa = (row.Divisa ?? "").Trim();
                    // A blank currency falls back to the default; a non-blank one is read straight
                    // from the same map that validation used.
                    var idDivisa = divisa.Length > 0 ? divisas[divisa] : divisaPorDefecto;

                    var nuevoId = await ImportadorRegistro.InsertarProductoAsync(cn, tx, row, iva.Item1, iva.Item2, idDivisa);
                    insertados++;
                    nuevosCodigos.Add(row.ProductKey);
                    altas.Add((nuevoId, row.ProductKey, row.ProductName));
                }

                // Logging happens after commit and is not given this connection or transaction, so
                // log entries are not part of the import's atomic work.
                await tx.CommitAsync();

                // The summary lists at most LimiteRespuesta new codes; with a limit of 2 and codes
                // A, B, C, it ends "A, B y mas".
                await RegistrarBitacoraProductoAsync(
                    "ImportarRegistroPro", productId: null,
                    productKey: null,
                    cambios: new[]
                    {
                        new BitacoraProductoCambio(
                            "importacion",
                            anterior: null,
                            nuevo: $"nuevos: {insertados}, modificados: {actualizados}, sin cambios: {sinCambios}, " +
                                     $"no importados: {saltados}; de {req.Rows.Count} filas: " +
                                     string.Join(", ", nuevosCodigos.Take(LimiteRespuesta)) +
                                     (nuevosCodigos.Count > LimiteRespuesta ? " y mas" : ""))
                    },
                    tsUtcTicks: DateTime.UtcNow.Ticks);

                // Alta de cada producto nuevo.
                foreach (var (productId, codigo, nombre) in altas.Take(MaxProductosAfectados))
                {
                    // Only the first MaxProductosAfectados inserts get their own entry; any others
                    // appear only in the summary.
                    await RegistrarBitacoraProductoAsync(
                        "ImportarRegistroPro.Alta", productId, codigo,
                        new[] { new BitacoraProductoCambio("alta", null, nombre) },
                        tsUtcTicks: null);
                }
                // Updates are capped the same way, each entry carrying the field-level before and
                // after values from the merge.
                foreach (var b in bitacora.Take(MaxProductosAfectados))
                {
                    await RegistrarBitacoraProductoAsync(
                        "ImportarRegistroPro.Actualizacion", b.ProductID, b.Codigo,
                        b.Cambios.Select(c => new BitacoraProductoCambio(c.Campo, c.Antes, c.Despues)),
                        tsUtcTicks: null);
                }

                // Updated and unchanged counts appear only when updating was requested, and
                // unchanged only if positive; 3 new, 2 updated, 0 unchanged and 1 skipped gives "3
                // productos nuevos, 2 actualizados, 1 saltados".
                var mensaje = $"{insertados} productos nuevos"
                    + (req.Actualizar
                        ? $", {actualizados} actualizados" + (sinCambios > 0 ? $", {sinCambios} sin cambios" : "")
                        : "")
                    + $", {saltados} saltados";
                return Ok(new
                {
                    ok = true,
                    insertados,
                    actualizados,
                    sinCambios,
                    saltados,
                    errores,
                    mensaje
                });
            }
            catch (Exception ex)
            {
                // Any failure inside the transaction, ArgumentException included, rolls everything
                // back and returns a generic 500 with the details only in the log.
                await tx.RollbackAsync();
                _logger.LogError(ex, "Error en importacion de productos");
                return StatusCode(500, new { ok = false, error = "Error interno al importar" });
            }
        }
        catch (ArgumentException ex)
        {
            // Because the inner catch handles every exception type, only an ArgumentException from
            // opening the connection or starting the transaction reaches this handler.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception ex)
        {
            // Other failures while opening the connection or starting the transaction are logged
            // and return the same generic 500.
            _logger.LogError(ex, "Error en importacion de productos");
            return StatusCode(500, new { ok = false, error = "Error interno al importar" });
        }
    }
}
