/*
 * Validates an uploaded .xlsx recipe book, parses its sheets into in-memory ingredients, recipes,
 * recipe lines, unit factors and supplier quotes, then replaces the stored recipe book inside one
 * SQL transaction. Parsing runs first and needs no database; the connection opens only once every
 * collection is built. Manually entered links, equivalences and quotes are read before the delete
 * and re-attached by each ingredient's normalized key. Warnings for skipped or incomplete data
 * build up in avisos and are returned with the counts.
 */
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class RecetarioController : ControllerBase
{
    // ------------------------------------------------------------------
    // 1. Importar el xlsx del recetario
    // ------------------------------------------------------------------
    [HttpPost("importar")]
    public async Task<IActionResult> Importar([FromForm] IFormFile? archivo, [FromQuery] bool reemplazar = false)
    {
        // Empty or missing uploads are rejected before any copying, and the size limit is checked
        // on the declared length so oversized files are never buffered.
        if (archivo == null || archivo.Length == 0)
            return BadRequest(new { mensaje = "No se recibio ningun archivo." });
        if (archivo.Length > MaxTamanoBytes)
            return BadRequest(new { mensaje = "El archivo excede el maximo permitido." });

        // Extension y firma del archivo antes de abrir el paquete.
        var ext = Path.GetExtension(archivo.FileName ?? "");
        // Only the extension is checked here; the content itself is verified by the ZIP signature
        // below.
        if (!ext.Equals(".xlsx", StringComparison.OrdinalIgnoreCase))
            return BadRequest(new { mensaje = "El recetario debe ser un archivo de Excel (.xlsx)." });

        // The whole upload is buffered in memory so the signature can be checked and each sheet
        // can be read again from the same stream.
        using var ms = new MemoryStream();
        await archivo.CopyToAsync(ms);

        // XLSX es el ZIP de Office: 'PK\x03\x04'.
        var buf = ms.GetBuffer();
        // GetBuffer exposes the underlying array, so the length test keeps the four byte checks
        // inside the copied data.
        if (ms.Length < 4 || buf[0] != 0x50 || buf[1] != 0x4B || buf[2] != 0x03 || buf[3] != 0x04)
            return BadRequest(new { mensaje = "El archivo no corresponde a un documento de Excel valido." });

        List<Dictionary<string, object?>> hInsumos, hCotizaciones, hRecetas, hRenglones, hEquivalencias;
        try
        {
            // The four required sheets are confirmed before any of them is read, so a missing
            // sheet gets a named error instead of a generic parse failure.
            var hojas = NombresDeHojas(ms, null).ToHashSet(StringComparer.OrdinalIgnoreCase);
            foreach (var hoja in new[] { HojaInsumos, HojaCotizaciones, HojaRecetas, HojaRenglones })
            {
                if (!hojas.Contains(hoja))
                    return BadRequest(new { mensaje = "Al archivo le falta la hoja requerida: '" + hoja + "'." });
            }

            hInsumos      = Hoja(ms, HojaInsumos);
            hCotizaciones = Hoja(ms, HojaCotizaciones);
            hRecetas      = Hoja(ms, HojaRecetas);
            hRenglones    = Hoja(ms, HojaRenglones);
            // La hoja de equivalencias es opcional: si el archivo no la trae, el import corre igual.
            hEquivalencias = hojas.Contains(HojaEquivalencias) ? Hoja(ms, HojaEquivalencias) : new();
        }
        catch (Exception ex)
        {
            // Any read error is logged and answered with 400, not 500, because at this point
            // nothing has touched the database.
            _log.LogError(ex, "Recetario: el archivo no pudo leerse como xlsx.");
            return BadRequest(new { mensaje = "El archivo no es un Excel valido o esta dañado." });
        }

        // Warnings from every stage collect here and go back in the success response.
        var avisos = new List<string>();

        // 2. Insumos: id -> (nombre, clave, equivalencia, unidad de la equivalencia,
        // proveedor preferido, precio preferido).
        var insumos = new Dictionary<int, (string nombre, string clave, decimal? equivalencia, string? unidadEquivalencia, string? provPref, decimal? precioPref)>();
        // Holds every normalized key handed out so far, so each ingredient gets a unique key even
        // when names collide.
        var claves = new HashSet<string>();
        foreach (var r in hInsumos)
        {
            var id = Ent(r, ColIdInsumo);
            if (id is null) continue;

            var nombre = Txt(r, ColNombreInsumo);
            if (nombre is null) continue;

            // Names longer than MaxLargoNombre are cut, not rejected.
            nombre = nombre.Length > MaxLargoNombre ? nombre[..MaxLargoNombre] : nombre;

            // Dos insumos con el mismo nombre normalizado se distinguen por su id.
            var clave = Normalizar(nombre);
            // Example: if rows with ids 4 and 9 both normalize to the same key, the row read first
            // keeps it and id 9 gets that key plus "#9".
            if (!claves.Add(clave))
            {
                clave = clave + "#" + id.Value.ToString();
                claves.Add(clave);
            }

            // A repeated id overwrites the earlier row, so the last row for an id wins.
            insumos[id.Value] = (
                nombre,
                clave,
                Num(r, ColEquivalencia),
                NormalizarUnidad(Txt(r, ColUnidadEquivalencia)),
                Txt(r, ColProveedorPreferido),
                Num(r, ColPrecioPreferido));
        }

        // 3. Recetas.
        var recetas = new Dictionary<int, (string nombre, string? categoria, string? tipo, int rendimiento, string? notas)>();
        foreach (var r in hRecetas)
        {
            var id = Ent(r, ColIdReceta);
            if (id is null) continue;

            var nombre = Txt(r, ColNombreReceta);
            if (nombre is null) continue;

            // A missing yield falls back to RendimientoPorDefecto instead of skipping the recipe.
            var rendimiento = Ent(r, ColRendimiento) ?? RendimientoPorDefecto;
            // As with ingredients, a repeated recipe id keeps the last row; the category is stored
            // in upper case.
            recetas[id.Value] = (
                nombre.Length > MaxLargoNombre ? nombre[..MaxLargoNombre] : nombre,
                Txt(r, ColCategoria)?.ToUpperInvariant(),
                Txt(r, ColTipoReceta),
                rendimiento,
                Txt(r, ColNotasReceta));
        }

        // 4. Renglones: solo los que apuntan a una receta y a un insumo existentes.
        var lineas = new List<(int receta, int orden, int insumo, decimal cantidad, string? unidad, string? nota, bool conAjuste)>();
        var omitidos = 0;
        foreach (var r in hRenglones)
        {
            var receta = Ent(r, ColIdReceta);
            // The ingredient id is read only when a recipe id exists; either missing, or pointing
            // to an unknown recipe or ingredient, counts the line as skipped.
            var insumo = receta.HasValue ? Ent(r, ColIdInsumo) : null;
            if (receta is null || insumo is null
                || !recetas.ContainsKey(receta.Value) || !insumos.ContainsKey(insumo.Value))
            {
                omitidos++;
                continue;
            }

            var leida = Num(r, ColCantidad);
            // Missing, zero or negative quantities become 0, so a line with -2 is kept with
            // quantity 0 and reported below, not dropped.
            var cantidad = leida.HasValue && leida.Value > 0 ? leida.Value : 0m;

            // The quantity is rounded to 6 decimals (1.2345678 becomes 1.234568); the recipe unit
            // column is preferred over the generic unit column, and conAjuste is true whenever the
            // adjustment cell holds any number.
            lineas.Add((
                receta.Value,
                Ent(r, ColOrden) ?? 0,
                insumo.Value,
                Math.Round(cantidad, 6),
                NormalizarUnidad(Txt(r, ColUnidadReceta) ?? Txt(r, ColUnidad)),
                Txt(r, ColNotaRenglon),
                Num(r, ColAjuste).HasValue));
        }

        // Checked only after parsing, so a file whose rows were all skipped is rejected like an
        // empty one.
        if (insumos.Count == 0 || recetas.Count == 0 || lineas.Count == 0)
            return BadRequest(new { mensaje = "El archivo no trae insumos, recetas o renglones validos." });

        if (omitidos > 0)
            avisos.Add($"{omitidos} renglon(es) se omitieron porque su receta o su insumo no existe.");

        var sinCantidad = lineas.Count(l => l.cantidad == 0);
        if (sinCantidad > 0)
            avisos.Add($"{sinCantidad} renglon(es) no traen cantidad y quedan en cero.");

        // Each ingredient's price unit is derived from its recipe lines, and the steps below use
        // it to decide which units need a conversion factor.
        var unidadPrecio = insumos.Keys.ToDictionary(id => id, id => UnidadDePrecio(id, lineas));

        // 5. Equivalencias capturadas en la hoja opcional: (insumo, unidad) -> valor.
        var manuales = new Dictionary<(int insumo, string? unidad), decimal>();
        // A later row for the same ingredient and unit overrides an earlier one; values that are
        // missing, zero or negative are ignored.
        foreach (var r in hEquivalencias)
        {
            var id = Ent(r, ColIdInsumo);
            if (id is null) continue;

            var unidad = NormalizarUnidad(Txt(r, ColUnidad));
            if (unidad is null) continue;

            var valor = Num(r, ColEquivalencia);
            if (valor.HasValue && valor.Value > 0)
                manuales[(id.Value, unidad)] = valor.Value;
        }

        // 6. Factor de cada (insumo, unidad de receta) hacia la unidad de precio.
        // Prioridad: la hoja de equivalencias, luego la equivalencia del insumo y al
        // final el peso por pieza estimado.
        var equivalencias = new List<(int insumo, string? unidad, decimal factor, bool estimada, string fuente)>();
        // Only lines whose unit needs converting are grouped, so each (ingredient, unit) pair gets
        // at most one factor however many recipes use it.
        foreach (var g in lineas.Where(l => RequiereEquivalencia(l.insumo, l.unidad, unidadPrecio)).GroupBy(l => (l.insumo, l.unidad)))
        {
            var (id, unidad) = g.Key;
            var unidadDePrecio = unidadPrecio[id];
            var insumo = insumos[id];
            decimal? valor = null;
            var estimada = false;
            var fuente = "";

            // A value from the equivalences sheet wins over everything else.
            if (manuales.TryGetValue((id, unidad), out var manual))
            {
                valor = manual;
                fuente = "hoja";
            }
            else if (insumo.equivalencia > 0
                && (string.Equals(insumo.unidadEquivalencia, unidad, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(insumo.unidadEquivalencia, unidadDePrecio, StringComparison.OrdinalIgnoreCase)))
            {
                valor = insumo.equivalencia;
                fuente = "insumo";
            }
            else if (RecetarioCalculo.KgPorPiezaEstimado.TryGetValue(Normalizar(insumo.nombre), out var estimado))
            {
                valor = estimado;
                estimada = true;
                fuente = "estimada";
            }

            // When no source gives a value, or FactorEquivalencia cannot convert the pair, that
            // pair gets no equivalence row.
            if (valor.HasValue)
            {
                var factor = FactorEquivalencia(unidad, unidadDePrecio, valor.Value);
                if (factor.HasValue)
                    equivalencias.Add((id, unidad, factor.Value, estimada, fuente));
            }
        }

        // 7. Cotizaciones: una por (insumo, proveedor, precio).
        var cotizaciones = new List<(int insumo, string? prov, decimal precio, string? uOrig, string? desc, bool revisar, bool pref)>();
        // Quotes for unknown ingredients and quotes without a positive price are dropped silently.
        foreach (var r in hCotizaciones)
        {
            var id = Ent(r, ColIdInsumo);
            if (id is null || !insumos.ContainsKey(id.Value)) continue;

            var precio = Num(r, ColPrecio);
            if (!precio.HasValue || precio.Value <= 0) continue;

            var prov  = Txt(r, ColProveedor);
            var uOrig = Txt(r, ColUnidad);
            var desc  = Txt(r, ColDescripcion);
            var p = Math.Round(precio.Value, 4);

            // Duplicates compare provider case-insensitively and the rounded price, so "Prov A" at
            // 10.00001 and "prov a" at 10.0 are one quote and only the first is kept.
            if (cotizaciones.Any(c => c.insumo == id.Value
                && string.Equals(c.prov, prov, StringComparison.OrdinalIgnoreCase)
                && c.precio == p))
                continue;

            var ins = insumos[id.Value];
            // A quote is preferred only when both its provider and its price, rounded to 4
            // decimals, match the ingredient's preferred pair; e.g. a preferred price of 12.34567
            // matches a quote of 12.3457.
            var pref = ins.provPref != null
                && string.Equals(ins.provPref, prov, StringComparison.OrdinalIgnoreCase)
                && ins.precioPref.HasValue
                && Math.Round(ins.precioPref.Value, 4) == p;

            // Provider, unit and description are cut to their column limits, while the review flag
            // is worked out from the untruncated unit and description.
            cotizaciones.Add((
                id.Value,
                prov != null && prov.Length > MaxLargoProveedor ? prov[..MaxLargoProveedor] : prov,
                p,
                uOrig != null && uOrig.Length > MaxLargoUnidad ? uOrig[..MaxLargoUnidad] : uOrig,
                desc != null && desc.Length > MaxLargoDescripcion ? desc[..MaxLargoDescripcion] : desc,
                RequiereRevision(uOrig, desc),
                pref));
        }

        // Un insumo con mas de una cotizacion preferida conserva solo la primera.
        foreach (var g in cotizaciones.GroupBy(c => c.insumo).Where(grupo => grupo.Count(c => c.pref) > 1).ToList())
        {
            // Within each ingredient with several preferred quotes, the first in list order keeps
            // the flag and every later one loses it.
            var primera = true;
            for (int i = 0; i < cotizaciones.Count; i++)
            {
                if (cotizaciones[i].insumo == g.Key && cotizaciones[i].pref)
                {
                    if (!primera)
                    {
                        // The tuple is a value type and the indexer returns a copy, so the changed
                        // copy has to be written back into the list.
                        var cot = cotizaciones[i];
                        cot.pref = false;
                        cotizaciones[i] = cot;
                    }
                    primera = false;
                }
            }
        }

        // 8. Persistir en una sola transaccion.
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // The table check runs before the transaction opens, so a missing table returns early
            // without locking anything.
            if (!await TablaAsync(cn))
                return SinTabla();

            using var tx = cn.BeginTransaction();

            // A negative lock result is taken to mean another import holds it; returning here
            // disposes the uncommitted transaction, which rolls it back.
            if (await ObtenerCandadoAsync(cn, tx) < 0)
                return Conflict(new { mensaje = "Hay otra importacion del recetario en curso. Intenta de nuevo en unos momentos." });

            // An existing recipe book is replaced only when the caller passes reemplazar=true;
            // otherwise the 409 carries requiereReemplazar so the client can ask for confirmation.
            if (await ContarRecetasAsync(cn, tx) > 0 && !reemplazar)
                return Conflict(new { mensaje = "Ya hay un recetario cargado. Confirma para reemplazarlo.", requiereReemplazar = true });

            // Lo capturado a mano se lee antes de borrar para ligarlo a los insumos nuevos.
            var ligas = await LeerLigasAsync(cn, tx);
            // Manual equivalences and quotes are keyed by normalized ingredient key, not by id,
            // because ids are rebuilt from the new file.
            var equivalenciasManuales = await LeerEquivalenciasManualesAsync(cn, tx);
            var cotizacionesManuales = await LeerCotizacionesManualesAsync(cn, tx);

            // The delete and every insert below share one transaction, so a failure at any point
            // leaves the previous recipe book unchanged.
            await BorrarRecetarioAsync(cn, tx);

            // The saved links are passed along so each new ingredient row can take the link stored
            // under its key.
            await InsertarInsumosAsync(cn, tx, insumos.Select(kv => FilaInsumo(kv, ligas)));
            await InsertarRecetasAsync(cn, tx, recetas.Select(kv => FilaReceta(kv)));
            await InsertarRenglonesAsync(cn, tx, lineas.Select(l => FilaRenglon(l)));
            await InsertarCotizacionesAsync(cn, tx, cotizaciones.Select(c => new
            {
                insumo = c.insumo,
                prov = c.prov,
                precio = c.precio,
                uOrig = c.uOrig,
                desc = c.desc,
                revisar = c.revisar,
                pref = c.pref,
            }));
            await InsertarEquivalenciasAsync(cn, tx, equivalencias.Select(e => FilaEquivalencia(e, unidadPrecio)));

            // Ingredient keys are unique, as ensured during parsing, so this map cannot hit a
            // duplicate and turns a saved key into the new ingredient id.
            var idPorClave = insumos.ToDictionary(kv => kv.Value.clave, kv => kv.Key);

            // Manual equivalences whose ingredient key is gone from the new file are dropped
            // without a warning.
            foreach (var e in equivalenciasManuales.Where(x => idPorClave.ContainsKey(x.Item1)))
                await InsertarEquivalenciaManualAsync(cn, tx, idPorClave[e.Item1], e.Item2, e.Item3);

            // Manual quotes are inserted after the file quotes, so their preferred flag can
            // override the one worked out from the file.
            foreach (var c in cotizacionesManuales.Where(x => idPorClave.ContainsKey(x.Item1)))
            {
                // Una cotizacion manual preferida desplaza a la preferida del archivo.
                if (c.Item4)
                    await QuitarPreferidaAsync(cn, tx, idPorClave[c.Item1]);

                await InsertarCotizacionManualAsync(cn, tx, idPorClave[c.Item1], c.Item2, c.Item3, c.Item4, c.Item5);
            }

            // Only lost links are counted and reported; lost manual equivalences and quotes are
            // not.
            var ligasPerdidas = ligas.Keys.Count(clave => !idPorClave.ContainsKey(clave));
            if (ligasPerdidas > 0)
                avisos.Add($"{ligasPerdidas} liga(s) no se conservaron porque su insumo ya no esta en el recetario.");

            // Nothing is committed until every insert has succeeded; an exception before this
            // point reaches the catch block and the transaction is rolled back on disposal.
            tx.Commit();

            _log.LogInformation(
                "Recetario importado por {Usuario}: {Recetas} recetas, {Insumos} insumos, {Renglones} renglones, {Cotizaciones} cotizaciones, {Equivalencias} equivalencias.",
                Usuario, recetas.Count, insumos.Count, lineas.Count, cotizaciones.Count, equivalencias.Count);

            // The counts come from the parsed collections, not from the database, and
            // ligasConservadas is the number of saved links whose key still exists.
            return Ok(new
            {
                ok = true,
                recetas = recetas.Count,
                insumos = insumos.Count,
                renglones = lineas.Count,
                cotizaciones = cotizaciones.Count,
                cotizacionesRevisar = cotizaciones.Count(c => c.revisar),
                equivalencias = equivalencias.Count,
                estimadas = equivalencias.Count(e => e.estimada),
                sinCantidad,
                ligasConservadas = ligas.Count - ligasPerdidas,
                avisos,
            });
        }
        catch (Exception ex)
        {
            // Database and insert failures end here as a 500 with a generic message; the details
            // go only to the log.
            _log.LogError(ex, "Recetario: fallo la importacion.");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "No se pudo guardar el recetario." });
        }
    }
}
