/*
 * Applies a batch of scanned codes and quantities to a draft warehouse document as stock-count
 * lines. InyectarConteoAsync first checks the input without touching the database, then opens one
 * connection and one transaction and does every later read and write inside it. It locks the
 * document's source depot, checks that the document is still a draft, and stops early if the
 * idempotency key was already applied. It then resolves each code to one product and rejects the
 * whole batch if any product cannot be counted. Finally it sums quantities per product, writes the
 * count lines, a key row and an audit entry, and commits them together.
 */
using System.Linq;
using System.Text.Json;
using Dapper;
using SynoBex.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

public partial class InventoryRepository : IInventoryRepository
{
    public async Task<ResultadoInyeccionConteo> InyectarConteoAsync(
        int documentId,
        List<ConteoItemDto> items,
        string modo,
        string? usuario,
        string? idempotencyKey)
    {
        // A null list is treated as empty, so it ends in the "no valid code" failure result rather
        // than an exception.
        items ??= new List<ConteoItemDto>();

        // Any other mode value, including null, falls back to SOLO_APILAR, which adds lines
        // without removing earlier ones.
        bool idempotente = string.Equals(modo, "UPSERT_IDEMPOTENTE", StringComparison.OrdinalIgnoreCase);

        // Only Modo is set here; the early failure result below builds a new object and copies
        // just this value.
        var resultado = new ResultadoInyeccionConteo
        {
            Modo = idempotente ? "UPSERT_IDEMPOTENTE" : "SOLO_APILAR"
        };

        // ---------------------------------------------------------------------
        // 1) Validar entrada (sin tocar la BD)
        // ---------------------------------------------------------------------
        var validos = items
            .Where(i => i != null && !string.IsNullOrWhiteSpace(i.Codigo))
            .ToList();

        // Null entries and blank codes are dropped silently; a failure result is returned only
        // when nothing usable remains.
        if (validos.Count == 0)
            return new ResultadoInyeccionConteo
            {
                Success = false,
                Message = "No se recibieron items con código válido.",
                Modo = resultado.Modo
            };

        // The limit is checked against the full list, including entries dropped above, not just
        // the valid ones.
        if (items.Count > ImportacionLimites.MaxItemsPorConteo)
            throw new InventarioNegocioException(
                $"El conteo supera el tope de {ImportacionLimites.MaxItemsPorConteo} renglones por lote.");

        // The length is measured after trimming, which matches the form later used for lookup.
        if (validos.Any(it => it.Codigo.Trim().Length > ImportacionLimites.MaxLongitudCodigo))
            throw new InventarioNegocioException(
                $"Hay códigos demasiado largos (máx. {ImportacionLimites.MaxLongitudCodigo} caracteres).");

        // A blank key counts as no key, which turns off duplicate detection in step 5 and the key
        // row in step 10.
        string? idem = string.IsNullOrWhiteSpace(idempotencyKey) ? null : idempotencyKey.Trim();
        if (idem != null && idem.Length > ImportacionLimites.MaxLongitudIdempotencyKey)
            throw new InventarioNegocioException(
                $"La clave de idempotencia supera {ImportacionLimites.MaxLongitudIdempotencyKey} caracteres.");

        // Called before the connection below is opened, so it runs outside this method's
        // transaction.
        await AsegurarEsquemaAsync();

        // ---------------------------------------------------------------------
        // 2) Abrir UNA sola conexión y transacción ÚNICA y lineal
        // ---------------------------------------------------------------------
        using SqlConnection conn = new SqlConnection(_connIBC);

        await conn.OpenAsync();
        using SqlTransaction tran = conn.BeginTransaction();

        try
        {
            // -----------------------------------------------------------------
            // 3) Cargar movimiento: depósito origen y bloqueo del depósito
            // -----------------------------------------------------------------
            int? depotLeido = await conn.QueryFirstOrDefaultAsync<int?>(@"
                SELECT id_origen_almacen
                FROM Dragon.dbo.movimientos
                WHERE id_operacion_almacen = @documentId;",
                new { documentId },
                tran);

            // A missing document and a document with a null depot both end here, because either
            // gives null.
            if (depotLeido == null)
                throw new InventarioNegocioException("El movimiento no tiene depósito origen.");

            int depotId = depotLeido.Value;

            int bloqueo = await AdquirirBloqueoAsync(
                conn,
                tran,
                NombreBloqueoDeposito(depotId),
                ImportacionLimites.TimeoutBloqueoMs);

            // A negative result from the lock helper is treated as failure; zero or above lets the
            // method go on.
            if (bloqueo < 0)
                throw new InventarioNegocioException("No se pudo bloquear el depósito del movimiento. Intenta de nuevo.");

            // The depot is read again after the lock is taken, so a document moved to another
            // depot between the first read and the lock aborts instead of writing under the wrong
            // lock.
            int? mismoDeposito = await conn.ExecuteScalarAsync<int?>(@"
                SELECT 1
                FROM Dragon.dbo.movimientos
                WHERE id_operacion_almacen = @documentId
                  AND id_origen_almacen = @DepotID;",
                new { documentId, DepotID = depotId },
                tran);

            if (mismoDeposito == null)
                throw new InventarioNegocioException("El movimiento ya no pertenece al depósito origen.");

            // -----------------------------------------------------------------
            // 4) Idempotencia: cabecera ya confirmada -> NO escribir líneas
            // -----------------------------------------------------------------
            int? confirmado = await conn.ExecuteScalarAsync<int?>(@"
                SELECT 1
                FROM Dragon.dbo.movimientos
                WHERE id_operacion_almacen = @documentId
                  AND estado <> 1;",
                new { documentId },
                tran);

            // Only a document whose estado is exactly 1 passes this check; any other value stops
            // the method before anything is written.
            if (confirmado != null)
                throw new InventarioNegocioException("El documento ya está confirmado, no se inyectaron líneas.");

            // -----------------------------------------------------------------
            // 5) Clave de control ImportaConteo no repetida en el movimiento
            // -----------------------------------------------------------------
            if (idem != null)
            {
                // Rows tagged -201 are the key rows written in step 10, so a match means this key
                // was already applied to this document.
                int? existeClave = await conn.ExecuteScalarAsync<int?>(@"
                    SELECT 1
                    FROM Dragon.dbo.movimientosdet
                    WHERE doc = @documentId
                      AND tasa_aduana = -201
                      AND comentario = @idem;",
                    new { documentId, idem },
                    tran);

                if (existeClave != null)
                {
                    // Nothing has been written in this transaction yet, so the commit only ends
                    // it; the result reports success with zero lines.
                    tran.Commit();
                    resultado.Success = true;
                    resultado.Duplicado = true;
                    resultado.Insertados = 0;
                    resultado.Message = "Conteo ya aplicado previamente, no se duplicó.";
                    return resultado;
                }
            }

            // -----------------------------------------------------------------
            // 6) Resolver códigos. Si el código coincide con varios productos,
            //    gana el de prioridad 1; si aún quedan varios, es ambiguo.
            // -----------------------------------------------------------------
            var codigosUnicos = validos
                .Select(v => v.Codigo.Trim())
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            // The code list is sent as one JSON array parameter and expanded by OPENJSON, so the
            // query stays the same whatever the number of codes.
            string codigosJson = JsonSerializer.Serialize(codigosUnicos);

            IEnumerable<ProductoFila> filas = await conn.QueryAsync<ProductoFila>(@"
                SELECT cb.[Code] AS Codigo,
                       g.[DefaultPriorityOrder] AS Prioridad,
                       g.[IdProduct] AS ProductID,
                       g.[IsService] AS EsServicio,
                       g.[ProductTypeID],
                       g.[IsLotControlled] AS UsaLote,
                       g.[IsSerialControlled] AS UsaSerie
                FROM Dragon.dbo.CommodityBarCodes [cb] WITH (NOLOCK)
                INNER JOIN Dragon.dbo.Products g WITH (NOLOCK) ON (cb.IdProduct = g.IdProduct)
                WHERE g.[Deleted] = 0
                  AND cb.[Code] IN (SELECT value FROM OPENJSON(@json))
                ORDER BY cb.[Code], g.[DefaultPriorityOrder];",
                new { json = codigosJson },
                tran);

            // Materialised once so the per-code filtering below does not enumerate the query
            // result again.
            var filasPorCodigo = filas.ToList();

            // Holds the winning row for each resolved code, keyed case-insensitively; codes not
            // found or ambiguous never enter it, so step 7 skips their items.
            var mapaCodigosConflictivos = new Dictionary<string, ProductoFila>(StringComparer.OrdinalIgnoreCase);

            foreach (var cod in codigosUnicos)
            {
                var candidatos = filasPorCodigo.Where(f => string.Equals(f.Codigo, cod, StringComparison.OrdinalIgnoreCase)).ToList();
                if (candidatos.Count == 0)
                {
                    resultado.NoEncontrados.Add(cod);
                    continue;
                }

                // Example: code ABC matches product 10 with priority 1 and product 11 with
                // priority 2, so 10 wins; if 10 and 12 both had priority 1, or neither had
                // priority 1, the code is ambiguous.
                var ganadoresRank = candidatos
                    .Where(f => f.Prioridad == 1)
                    .GroupBy(f => f.ProductID)
                    .ToList();
                var ganadores = ganadoresRank.Count > 0
                    ? ganadoresRank
                    : candidatos
                        .GroupBy(f => f.ProductID)
                        .ToList();

                if (ganadores.Count > 1)
                {
                    resultado.Ambiguos.Add(cod);
                    continue;
                }

                // Rows of the winning group all belong to the same product, so any of them can
                // supply the flags read below.
                var ganador = ganadores[0].First();

                // Solo los productos comunes aceptan conteo. Los servicios y los tipos que
                // no llevan stock se rechazan antes de escribir, para reportarlos por separado.
                if (ganador.EsServicio == 1 || ganador.ProductTypeID == 4 ||
                    ganador.ProductTypeID == 3)
                {
                    resultado.NoInventariables.Add(cod);
                }
                else if (ganador.UsaLote == 1 || ganador.UsaSerie == 1)
                {
                    // Un código con control por lote o serie no cuenta. Se rechaza el bloque
                    // completo antes de escribir, igual que con los no inventariables.
                    resultado.ConLote.Add(cod);
                }

                mapaCodigosConflictivos[cod] = ganador;
            }

            // Si hay errores de validación, NO se escribe nada y se avisa en el resumen.
            if (resultado.NoInventariables.Count > 0 || resultado.ConLote.Count > 0)
            {
                // Rejected codes block the whole batch, and nothing has been written yet, so the
                // rollback only ends the transaction.
                tran.Rollback();

                var detalle = new List<string>();
                if (resultado.NoInventariables.Count > 0)
                    detalle.Add("Servicios/no inventariables: " + ResumirCodigos(resultado.NoInventariables));
                if (resultado.ConLote.Count > 0)
                    detalle.Add("Con lote o serie: " + ResumirCodigos(resultado.ConLote));

                resultado.Success = false;
                resultado.Message = "El conteo no se aplicó. " + string.Join("; ", detalle) + " Revísalo.";
                return resultado;
            }

			// -----------------------------------------------------------------
			// 7) Sumar cantidades por ProductID antes de escribir (suma simple)
			// -----------------------------------------------------------------
			var porProducto = new Dictionary<int, (ProductoFila fila, double cantidad)>();

			// Quantities are summed here, so each product gets one count line per submission
			// whatever the number of scans.
			foreach (var it in validos)
			{
				// Codes are trimmed here in the same way as when the map was built; items whose
				// code was not found or was ambiguous add nothing.
				if (!mapaCodigosConflictivos.TryGetValue(it.Codigo.Trim(), out var fila))
					continue;

				// Example: items "abc" with 2 and "ABC " with 3 both resolve to product 10 and
				// give 5; the row kept is the first one seen, so its code is the one stored on the
				// line.
				porProducto[fila.ProductID] = porProducto.TryGetValue(fila.ProductID, out var acc)
					? (acc.fila, acc.cantidad + it.Cantidad)
					: (fila, it.Cantidad);
			}

			// When every code was unfound or ambiguous, no lines are written, but the key row and
			// the audit entry still are, and the result is success with zero inserted.
			if (porProducto.Count > 0)
			{
				// -------------------------------------------------------------
				// 8) Modo UPSERT_IDEMPOTENTE: borrar líneas de conteo -301 de esos productos
				// -------------------------------------------------------------
				if (idempotente)
				{
					// Only -301 count lines for products in this batch are removed, so their new
					// totals replace the earlier ones while other products' count lines stay.
					await conn.ExecuteAsync(@"
						DELETE FROM Dragon.dbo.movimientosdet
						WHERE doc = @documentId
						  AND tasa_aduana = -301
						  AND id_producto IN (SELECT value FROM OPENJSON(@pids));",
						new
						{
							documentId,
							pids = JsonSerializer.Serialize(porProducto.Keys.ToList())
						},
						tran);
				}

				// -------------------------------------------------------------
				// 9) Insertar líneas con line correlativo a partir del máximo actual
				// -------------------------------------------------------------
				int currentLine = await conn.QuerySingleOrDefaultAsync<int>(@"
					SELECT ISNULL(MAX(line), 0)
					FROM Dragon.dbo.movimientosdet
					WHERE doc = @documentId;",
					new { documentId },
					tran);

				// The increment runs while ToList builds the list, once per product; with a
				// current maximum of 7 and two products, the lines are 8 and 9.
				var filasLineas = porProducto.Values.Select(p => new
				{
					doc = documentId,
					cantidad = p.cantidad,
					productId = p.fila.ProductID,
					codigo = p.fila.Codigo,
					line = ++currentLine,
					origen = "CONTEO",
					depotId
				}).ToList();

				// Dapper runs this insert once for each element of the list, inside the same
				// transaction.
				await conn.ExecuteAsync(@"
					INSERT INTO Dragon.dbo.movimientosdet
						(doc, line, id_producto, cantidad, id_almacen, tasa_aduana, codigo_barras, comentario)
					VALUES
						(@doc, @line, @productId, @cantidad, @depotId, -301, @codigo, @origen);",
					filasLineas,
					tran);

				// Counts products, not submitted items, because quantities were merged above.
				resultado.Insertados = filasLineas.Count;
			}

			// -----------------------------------------------------------------
			// 10) Clave de control: 1 fila por ImportaConteo aplicado
			// -----------------------------------------------------------------
			if (idem != null)
			{
				// The key row's line is computed in SQL after the count lines are inserted, so it
				// comes after them; its cantidad records how many count lines this submission
				// inserted.
				await conn.ExecuteAsync(@"
					INSERT INTO Dragon.dbo.movimientosdet (doc, line, tasa_aduana, comentario, usuario, modo, cantidad)
					SELECT @documentId, ISNULL(MAX(line), 0) + 1, -201, @idem, @usuario, @modo, @n
					FROM Dragon.dbo.movimientosdet
					WHERE doc = @documentId;",
					new
					{
						documentId,
						idem,
						usuario = Recortar(usuario, ImportacionLimites.MaxLongitudUsuario),
						modo = resultado.Modo,
						n = resultado.Insertados
					},
					tran);
			}

			// -----------------------------------------------------------------
			// 11) Bitácora y COMMIT único
			// -----------------------------------------------------------------
            await RegistrarBitacoraAsync(
				conn,
				tran,
				"CONTEO_INYECTADO",
				usuario,
				depotId,
				documentId,
				documentId,
				null,
				null,
				resultado.Insertados,
				null,
				$"Modo {resultado.Modo}, clave {idem ?? "(sin clave)"}, no encontrados {resultado.NoEncontrados.Count}, ambiguos {resultado.Ambiguos.Count}.");

			// The deletes, inserts, key row and audit entry are all applied at this single commit,
			// or none of them are.
			tran.Commit();
			resultado.Success = true;
			return resultado;
		}
		catch
		{
			// Business exceptions from the checks and any SQL error reach here; the early-return
			// paths have already committed or rolled back and never enter this block.
			try { tran.Rollback(); } catch { /* no ocultar la excepción original */ }
			// A bare throw rethrows the original exception with its stack trace unchanged.
			throw;
		}
	}
}
