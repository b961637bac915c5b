/*
 * Checks an uploaded product spreadsheet and answers with a per-row import preview. The upload is
 * checked by extension and leading bytes, then parsed into rows and a mode. One connection then
 * loads existing products, company defaults, product keys, units, taxes and valid fiscal catalog
 * keys through SdkProductImportHelper. In simple mode empty fields are filled before any lookup,
 * so every later check sees the filled values. Each row ends as ok, error, duplicado or
 * actualizar; the four counters always add up to the row count, because every row is counted
 * exactly once.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// Importador masivo de productos desde Excel (.xlsx).
///
/// Lee el archivo, completa los campos vacíos con los valores por defecto de la
/// empresa, valida cada fila contra los catálogos y devuelve por fila si el producto
/// es nuevo, se actualizaría, está duplicado o tiene error.
/// </summary>
public partial class ProductosSDKController : ControllerBase
{
    [HttpPost("importar")]
    public async Task<IActionResult> Importar([FromForm] IFormFile archivo)
    {
        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { ok = false, error = "No se recibió el archivo." });
        // Only the file name is checked here. The content check follows.
        if (!archivo.FileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { ok = false, error = "El archivo debe ser .xlsx." });

        // Validar firma ZIP (PK\x03\x04) para evitar que extensión engañosa pase.
        using (var sig = archivo.OpenReadStream())
        {
            // A file shorter than four bytes gives n < 4 and is rejected with the same message as
            // a wrong signature.
            var header = new byte[4];
            var n = await sig.ReadAsync(header, 0, 4);
            if (n < 4 || header[0] != 0x50 || header[1] != 0x4B || header[2] != 0x03 || header[3] != 0x04)
                return BadRequest(new { ok = false, error = "El archivo no es un .xlsx válido." });
        }

        try
        {
            List<ImportRow> rows;
            string modo;
            List<string> columnasIgnoradas;
            // A second stream is opened for parsing, so the parser starts from the beginning and
            // not from the bytes the signature check already read.
            using (var stream = archivo.OpenReadStream())
                (rows, modo, columnasIgnoradas) = await ProductosSDKExcelParser.ParseAsync(stream);

            if (rows.Count == 0)
                return BadRequest(new { ok = false, error = "El archivo no tiene filas de producto (fila 11 en adelante)." });

            // This one connection is passed to every helper call below and is disposed when the
            // try block ends.
            using var connection = await SqlSchemaConnectionHelper.OpenConnectionAsync(_connectionString);

            // Productos existentes (ID, nombre, clave) para detectar coincidencias por nombre.
            var existentes = await SdkProductImportHelper.GetProductosExistentesAsync(connection);
            var defaults = await SdkProductImportHelper.GetDefaultsImportAsync(connection);

            // En modo simple se completan los campos vacíos con los valores por defecto
            // y la clave del producto se genera a partir de su nombre.
            if (modo == "simple")
            {
                // Holds the keys already taken. It is updated after each generated key, so later
                // rows in the same file also avoid keys generated for earlier rows.
                var clavesUsadas = await SdkProductImportHelper.GetAllProductKeysAsync(connection);
                foreach (var r in rows)
                {
                    // Only a ProductTypeID of 1 is rewritten, to 4. Any other type value is kept.
                    if (r.ProductTypeID == 1)
                        r.ProductTypeID = 4;
                    if (string.IsNullOrWhiteSpace(r.ClaveProdServ))
                        r.ClaveProdServ = defaults.ClaveProdServ;
                    if (string.IsNullOrWhiteSpace(r.ClaveUnidad))
                        r.ClaveUnidad = "H87";
                    if (string.IsNullOrWhiteSpace(r.Unit))
                        r.Unit = "Pieza";
                    if (string.IsNullOrWhiteSpace(r.IVA))
                        r.IVA = defaults.Impuesto;
                    if (string.IsNullOrWhiteSpace(r.ProductKey))
                    {
                        r.ProductKey = SdkProductImportHelper.GenerarProductKey(r.ProductName, clavesUsadas);
                        clavesUsadas.Add(r.ProductKey);
                    }
                }
            }

            var unidades = await SdkProductImportHelper.GetUnidadesAsync(connection, null);

            // Blank keys are dropped and repeats are removed ignoring case. For example, "ab1" and
            // "AB1" give one lookup key.
            var claves = rows.Select(r => r.ProductKey)
                .Where(k => !string.IsNullOrWhiteSpace(k))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            var existingKeys = await SdkProductImportHelper.ExistingProductKeysAsync(connection, claves);

            // Claves en uso que no corresponden a un producto existente.
            var clavesOcupadas = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // A key returned here that also belongs to an existing product is left out. Those rows
            // take the existing-key path instead.
            foreach (var clave in await SdkProductImportHelper.GetClavesEnUsoAsync(connection, claves))
            {
                if (!existingKeys.Contains(clave))
                    clavesOcupadas.Add(clave);
            }

            // Filas nuevas sin clave SAT: se les propone la clave de los datos fiscales de la empresa.
            var clavesSatPropuestas = new HashSet<ImportRow>();
            foreach (var r in rows)
            {
                var existe = !string.IsNullOrWhiteSpace(r.ProductKey) && existingKeys.Contains(r.ProductKey);
                // Simple mode is excluded because it already filled ClaveProdServ above. Rows
                // proposed here are remembered, so their result can explain where the key came
                // from.
                if (!existe && modo != "simple" && string.IsNullOrWhiteSpace(r.ClaveProdServ) && !string.IsNullOrWhiteSpace(defaults.ClaveProdServ))
                {
                    r.ClaveProdServ = defaults.ClaveProdServ;
                    clavesSatPropuestas.Add(r);
                }
                if (!existe)
                    SdkProductImportHelper.NormalizarNuevo(r);
            }

            var impuestos = await SdkProductImportHelper.GetEmisorImpuestosAsync(connection, null);

            // An update plan is built only when the key matches exactly one current product. Keys
            // with zero or several matches get no plan, and the row is reported further down as
            // not updatable.
            var actuales = await SdkProductImportHelper.GetProductosActualesAsync(connection, existingKeys.ToList(), null, false);
            var updatesPlan = new Dictionary<ImportRow, ResultadoActualizacion>();
            foreach (var r in rows)
            {
                if (!string.IsNullOrWhiteSpace(r.ProductKey) && actuales.TryGetValue(r.ProductKey, out var lista) && lista.Count == 1)
                    updatesPlan[r] = SdkProductImportHelper.CombinarConActual(r, lista[0], impuestos, unidades);
            }

            // Valid catalog keys are fetched once, for both the raw rows and the merged update
            // rows. That one lookup serves both Validar calls below.
            var (clavesProdServ, clavesUnidad) = await SdkProductImportHelper.GetClavesSatValidasAsync(
                connection, rows.Concat(updatesPlan.Values.Select(c => c.Combinado)), null);

            var actualizarCount = 0;
            var filaPorClave = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            var okCount = 0;
            var dupCount = 0;
            var errCount = 0;
            // The counter is raised before use, so the first row reports Fila 2, the second 3, and
            // so on.
            var fila = 1;
            var resultados = new List<ImportRowResult>();
            foreach (var r in rows)
            {
                fila++;
                var rr = new ImportRowResult
                {
                    Fila = fila,
                    ClaveSugerida = modo == "simple",
                    ProductKey = r.ProductKey ?? "",
                    ProductName = r.ProductName ?? "",
                    ProductDescription = r.ProductDescription,
                    Category1 = r.Category1,
                    BarCode = r.BarCode,
                    Unit = r.Unit,
                    ProductTypeID = r.ProductTypeID,
                    PriceList = r.PriceList,
                    CostPrice = r.CostPrice,
                    PricePromo = r.PricePromo,
                    ClaveProdServ = r.ClaveProdServ,
                    ClaveUnidad = r.ClaveUnidad,
                    AvailableForSale = r.AvailableForSale,
                    CanSaleNegative = r.CanSaleNegative,
                    IVA = r.IVA,
                    ErrorLectura = r.ErrorLectura,
                    Category2 = r.Category2,
                    Category3 = r.Category3,
                    Category4 = r.Category4,
                    UnitSale = r.UnitSale,
                    UnitBuy = r.UnitBuy,
                    UnitFiscal = r.UnitFiscal,
                    QtyMinimum = r.QtyMinimum,
                    ProductVolume = r.ProductVolume,
                    Waranty = r.Waranty,
                    NewProduct = r.NewProduct,
                    ProductIsDemo = r.ProductIsDemo,
                    UseLot = r.UseLot,
                    UseSerialNumber = r.UseSerialNumber,
                    DiscontinuedOn = r.DiscontinuedOn,
                    PricePromoValidFrom = r.PricePromoValidFrom,
                    PricePromoValidUntil = r.PricePromoValidUntil,
                    Divisa = r.Divisa,
                    CamposConValor = r.CamposConValor,
                    ClaveSatPropuesta = clavesSatPropuestas.Contains(r)
                };

                // A coincidencia with a null Item2 is the default tuple, meaning no existing name
                // matched. Similares counts only names of six or more characters. For example, a
                // normalized name "tornillo" counts "tornillo acero" but not "tornillos".
                var nNorm = NormalizarNombre(r.ProductName);
                var coincidencia = existentes.FirstOrDefault(x => NormalizarNombre(x.Item2) == nNorm);
                if (coincidencia.Item2 != null)
                    rr.ExisteProductoId = coincidencia.Item1;
                rr.Similares = nNorm.Length >= 6
                    ? existentes.Count(x => NormalizarNombre(x.Item2).StartsWith(nNorm + " "))
                    : 0;

                var existe = !string.IsNullOrWhiteSpace(r.ProductKey) && existingKeys.Contains(r.ProductKey);
                // Rows whose key already exists skip validation here. The merged update row is
                // validated further down instead.
                var errorValidacion = existe ? null : SdkProductImportHelper.Validar(r, clavesProdServ, clavesUnidad, impuestos, unidades);
                if (errorValidacion != null)
                {
                    rr.Estado = "error";
                    rr.Mensaje = errorValidacion;
                    errCount++;
                }
                else if (!string.IsNullOrWhiteSpace(r.ProductKey) && filaPorClave.TryGetValue(r.ProductKey, out var filaPrevia))
                {
                    // The checks run in order: validation error, repeated key within the file,
                    // existing key, same name, key in use by something else, ok. Only the first
                    // match applies.
                    rr.Estado = "error";
                    rr.Mensaje = $"Clave duplicada en el archivo (fila {filaPrevia}).";
                    errCount++;
                }
                else if (existe)
                {
                    rr.Estado = "duplicado";
                    dupCount++;
                    // When there is no plan, the message reports how many products share the key:
                    // 0 or more than one.
                    if (!updatesPlan.TryGetValue(r, out var plan))
                    {
                        rr.Mensaje = $"La clave coincide con {(actuales.TryGetValue(r.ProductKey!, out var coincidentes) ? coincidentes.Count : 0)} productos; no se puede actualizar.";
                    }
                    else
                    {
                        rr.ActualizarProductoId = actuales[r.ProductKey!][0].ProductID;
                        // An error from merging takes precedence. Otherwise the merged row is
                        // validated against the same catalogs as new rows.
                        var errorCombinado = plan.Error ?? SdkProductImportHelper.Validar(plan.Combinado, clavesProdServ, clavesUnidad, impuestos, unidades);
                        if (errorCombinado != null)
                        {
                            rr.Mensaje = "No se puede actualizar: " + errorCombinado;
                        }
                        else if (plan.Cambios.Count == 0)
                        {
                            rr.Mensaje = "Sin cambios respecto al producto existente.";
                        }
                        else
                        {
                            rr.Estado = "actualizar";
                            // The row was counted as duplicado above. It is moved to
                            // actualizarCount here, so it is counted only once.
                            dupCount--;
                            actualizarCount++;
                            rr.Cambios = plan.Cambios;
                            rr.Mensaje = $"Se actualizarán {plan.Cambios.Count} campo(s).";
                        }
                    }
                }
                else if (rr.ExisteProductoId.HasValue)
                {
                    // ExisteProductoId came from existentes in this same iteration, so First finds
                    // it. Item3 is added to the message only when it is not empty.
                    var mismoNombre = existentes.First(x => x.Item1 == rr.ExisteProductoId.Value);
                    rr.Estado = "duplicado";
                    rr.Mensaje = $"Ya existe un producto con el mismo nombre (ID {mismoNombre.Item1}{(mismoNombre.Item3.Length > 0 ? ", clave " + mismoNombre.Item3 : "")}).";
                    dupCount++;
                }
                else if (clavesOcupadas.Contains(r.ProductKey))
                {
                    rr.Estado = "duplicado";
                    rr.Mensaje = "La clave ya está en uso.";
                    dupCount++;
                }
                else
                {
                    rr.Estado = "ok";
                    okCount++;
                    if (rr.ClaveSatPropuesta)
                        rr.Mensaje = "Clave SAT " + r.ClaveProdServ + " tomada de los datos fiscales de la empresa.";
                }

                // Only the first row with a given key is recorded, so every later repeat points
                // back to that first row. The key is stored even when that first row ended in
                // error.
                if (!string.IsNullOrWhiteSpace(r.ProductKey) && !filaPorClave.ContainsKey(r.ProductKey))
                    filaPorClave[r.ProductKey] = fila;
                resultados.Add(rr);
            }

            // The counters come back with the rows. Each tax type is flagged as predeterminado
            // when its name equals impuestos.Impuesto.
            return Ok(new
            {
                ok = true,
                modo,
                totalFilas = rows.Count,
                okCount,
                dupCount,
                errCount,
                actualizarCount,
                rows = resultados,
                columnasIgnoradas,
                impuestos = impuestos.Tipos.Select(t => new
                {
                    id = t.Item1,
                    nombre = t.Item2,
                    predeterminado = t.Item2 == impuestos.Impuesto
                }),
                defaults
            });
        }
        catch (ArgumentException ex)
        {
            // An ArgumentException from anywhere in the import has its message returned to the
            // client as a 400. Any other exception is logged and answered with a generic 500.
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error importando productos SDK");
            return StatusCode(500, new { ok = false, error = "Error interno al importar productos." });
        }
    }
}
