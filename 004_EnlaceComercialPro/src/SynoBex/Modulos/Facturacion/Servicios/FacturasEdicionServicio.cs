/*
 * Edits an existing invoice in one SQL transaction that ActualizarAsync opens and passes, as
 * connection plus transaction, to every helper and data call. ActualizarAsync runs
 * ValidarEdicionAsync first, then updates the header, the CFD data (GuardarDatosCfdAsync) and the
 * regime (LimpiarYPoblarRegimenDoctRowAsync). When lines are sent, ReemplazarPartidasAsync deletes
 * the old lines and inserts each new one through InsertarPartidaAcumularAsync. Each inserted line
 * adds its amounts to a shared AcumuladoPartidas, which ActualizarTotalesFacturaAsync turns into
 * the document totals and the ImpuestosTotales breakdown. Some side steps only log their errors;
 * any other exception rolls back and becomes a 500 Resultado.
 */
using System.Data;
using System.Globalization;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;

namespace SynoBex.Modulos.Facturacion.Servicios;

/// <summary>
/// Servicio de orquestación para la edición transaccional de facturas/notas de crédito.
/// Toda la operación (cabecera, datos CFD, régimen, partidas y recálculo de totales) se
/// ejecuta dentro de UNA sola transacción SQL. Si cualquier paso falla, se hace ROLLBACK total
/// y la factura queda exactamente como estaba antes — imposible quedar a medias.
/// </summary>
public static class FacturasEdicionServicio
{
    /// <summary>
    /// <param name="Status">Código HTTP a devolver.</param>
    /// <param name="Cuerpo">Cuerpo JSON de la respuesta.</param>
    /// </summary>
    public sealed record Resultado(int Status, object Cuerpo);

    /// <summary>
    /// Builds the failure body shape used by every error path: success false plus a message, paired
    /// with the given HTTP status.
    /// </summary>
    private static Resultado Error(int status, string mensaje)
        => new(status, new { success = false, message = mensaje });

    /// <summary>Acumulador de totales que se va calculando durante el insert de partidas.</summary>
    public sealed class AcumuladoPartidas
    {
        /// <summary>
        /// Gross amount, quantity times price, before discount; the discount is kept apart in
        /// Descuento and subtracted only when the total is computed.
        /// </summary>
        public decimal SubTotal { get; set; }
        /// <summary>
        /// Sum of each line's transferred tax, already rounded to two decimals per line.
        /// </summary>
        public decimal Impuestos { get; set; }
        public decimal Descuento { get; set; }
        /// <summary>
        /// Sum of every withholding amount over all lines, subtracted from the document total.
        /// </summary>
        public decimal Retenciones { get; set; }
        /// <summary>
        /// Withholding amounts summed by resolved name across all lines, so two lines with the same
        /// withholding name share one entry in the totals breakdown.
        /// </summary>
        public Dictionary<string, decimal> RetencionPorNombre { get; } = new();
    }

    /// <summary>Contadores agrupados de operaciones sobre Partidas y PartidasSAT.</summary>
    public sealed class ConteoPartidas
    {
        /// <summary>Filas de Partidas eliminadas.</summary>
        public int Borradas { get; set; }

        /// <summary>Filas de Partidas insertadas.</summary>
        public int Insertadas { get; set; }

        /// <summary>Filas de PartidasSAT insertadas.</summary>
        public int SatInsertadas { get; set; }
    }

    /// <summary>
    /// Aplica los cambios de una edición completa.
    /// Orden: validación → Cabecera → datos CFD → régimen fiscal → Partidas →
    /// recálculo de Totales e ImpuestosTotales.
    /// </summary>
    /// <param name="connectionString">Cadena de conexión SQL Server.</param>
    /// <param name="s">Modelo validado para editar la factura.</param>
    /// <param name="logger">Logger estructurado.</param>
    /// <returns>Resultado con status HTTP y cuerpo para la respuesta.</returns>
    public static async Task<Resultado> ActualizarAsync(
        string connectionString,
        SolicitudEdicionFactura s,
        ILogger logger)
    {
        // Every step below works on this one document id from the request.
        long docId = s.DocumentId;

        // The connection and transaction are shared by every helper; each data call receives both,
        // so all writes commit or roll back together.
        using var db = new SqlConnection(connectionString);
        await db.OpenAsync();
        using var tx = await db.BeginTransactionAsync();

        try
        {
            // A non-null result means the edit is refused; the transaction is rolled back before
            // anything was written and that result is returned as is.
            var validacion = await ValidarEdicionAsync(db, tx, s);
            if (validacion is not null)
            {
                await tx.RollbackAsync();
                return validacion;
            }

            // The CFD schema is detected once, inside the transaction, then used by the CFD save
            // and echoed in the response so the caller can see which columns were found.
            var esquemaCfd = await FacturasModificarDatos.VerificarEsquemaCfdDocAsync(db, tx);

            // May be null when no code was sent or it could not be resolved; in that case the
            // header is given a null currency.
            long? monedaId = await ObtenerMonedaIdAsync(db, tx, s.Moneda);
            int filasDocumento = await FacturasModificarDatos.ActualizarCabeceraAsync(
                db, tx, docId,
                new FacturasModificarDatos.CabeceraCambios(
                    s.Fecha, s.Titulo, s.ClienteId, s.VendedorId, s.AlmacenId,
                    s.CondicionPagoId, monedaId, s.TipoCambio));

            // Returns the number of CFD rows inserted or updated; insert and update errors are
            // rethrown and abort the whole edit.
            int filasDocumentoCfd = await GuardarDatosCfdAsync(db, tx, esquemaCfd, s, logger);

            try
            {
                // A failed receptor sync is only logged and the edit continues.
                await FacturasModificarDatos.SincronizarReceptorDocumentoAsync(db, tx, docId);
            }
            catch (Exception ex)
            {
                logger.LogWarning(ex, "No se pudo sincronizar el receptor del documento docId={DocId}", docId);
            }

            // Must run after the header and CFD data are saved; it throws when no regime can be
            // resolved, which rolls back the whole edit.
            await LimpiarYPoblarRegimenDoctRowAsync(db, tx, docId, s.RegimenSat, logger);

            try
            {
                // Like the receptor sync, a failure here is only logged.
                await FacturasModificarDatos.SincronizarRegimenDocumentoAsync(db, tx, docId);
            }
            catch (Exception ex)
            {
                logger.LogWarning(ex, "No se pudo sincronizar el régimen del documento docId={DocId}", docId);
            }

            bool tieneItemCFDiSAT = false;
            try
            {
                // Whether ItemCFDiSAT exists decides whether SAT rows are deleted, inserted and
                // updated for the lines; a failing check counts as absent.
                tieneItemCFDiSAT = await FacturasModificarDatos.ExisteTablaAsync(db, tx, "ItemCFDiSAT");
            }
            catch
            {
                tieneItemCFDiSAT = false;
            }

            // When no lines are sent the existing lines stay, and only their currency follows a
            // resolved new currency; sent lines get their currency from ReemplazarPartidasAsync
            // instead.
            if (s.Partidas is null && monedaId is > 0)
                await FacturasModificarDatos.ActualizarMonedaPartidasAsync(db, tx, docId, monedaId.Value);

            // Without sent lines the counts stay at zero in the response.
            var conteo = new ConteoPartidas();
            if (s.Partidas is not null)
                conteo = await ReemplazarPartidasAsync(db, tx, docId, s.Partidas, monedaId, tieneItemCFDiSAT, logger);

            // Commit happens only after every step, including the totals recalculation, has
            // finished without throwing.
            await tx.CommitAsync();

            // Reports per-table affected rows and the schema features detected, so the caller can
            // tell which optional tables and columns were used.
            var cuerpo = new
            {
                success = true,
                message = "Factura actualizada correctamente",
                documentId = docId,
                rowsAfectadas = new
                {
                    documento = filasDocumento,
                    documentoCFD = filasDocumentoCfd,
                    partidasBorradas = conteo.Borradas,
                    partidasInsertadas = conteo.Insertadas,
                    partidasSATInsertadas = conteo.SatInsertadas
                },
                esquemaDetectado = new
                {
                    usaUsoCFDI = esquemaCfd.UsoCFDI,
                    usaReceptorUsoCFDI = esquemaCfd.ReceptorUsoCFDI,
                    soportaRegimenFiscalReceptor = esquemaCfd.RegimenFiscalReceptor,
                    soportaExportacion = esquemaCfd.Exportacion,
                    soportaDomicilioFiscalReceptor = esquemaCfd.DomicilioFiscalReceptor,
                    soportaItemCFDiSAT = tieneItemCFDiSAT
                }
            };
            return new Resultado(200, cuerpo);
        }
        catch (Exception ex)
        {
            // A rollback failure is ignored so the original exception is the one logged and
            // reported.
            try { await tx.RollbackAsync(); } catch { /* swallow */ }
            logger.LogError(ex, "Error aplicando edición de factura docId={DocId}", docId);
            // Only InvalidOperationException messages, the ones this class builds for bad
            // products, rates, amounts or regime, reach the caller; any other error gets a generic
            // text. Both answer 500.
            return Error(500, ex is InvalidOperationException ? ex.Message : "Error al actualizar la factura");
        }
    }

    /// <summary>Valida que la factura exista, no esté timbrada, cancelada ni bloqueada, y que el cliente exista.</summary>
    private static async Task<Resultado?> ValidarEdicionAsync(
        IDbConnection db, IDbTransaction tx, SolicitudEdicionFactura s)
    {
        // Checks run in a fixed order and the first failing one decides the status: 404 missing,
        // 422 stamped or cancelled, 409 locked, 422 wrong type, 422 with payments, 422 unknown
        // client.
        long docId = s.DocumentId;
        // A negative status from the data layer is how a missing document is detected.
        if (await FacturasModificarDatos.ObtenerEstatusDocumentoAsync(db, tx, docId) < 0)
            return Error(404, "La factura no existe.");

        dynamic? documento = await FacturasModificarDatos.ObtenerDocumentoCfdAsync(db, tx, docId);
        // A missing CFD row counts as an empty UUID and Estatus 0, so it passes this check.
        string uuid = documento != null ? (string)(documento.UUID ?? "") : "";
        int estatus = documento != null ? Convert.ToInt32(documento.Estatus) : 0;
        // Any non-empty UUID, or an Estatus of 3, blocks the edit.
        if (!string.IsNullOrEmpty(uuid) || estatus == 3)
            return Error(422, "La factura ya fue timbrada o cancelada y no puede editarse.");

        dynamic? control = await FacturasModificarDatos.ObtenerControlEdicionAsync(db, tx, docId);
        // A missing control row is treated the same as a lock.
        if (control == null || control.BloqueadoPor != null)
            return Error(409, "La factura está bloqueada para edición.");

        // Only the document type equal to TipoDocumentoFactura can be edited; a null type is
        // refused too.
        if (control.TipoDocumento == null
            || Convert.ToInt64(control.TipoDocumento) != FacturasModificarDatos.TipoDocumentoFactura)
            return Error(422, "El documento no es una factura editable.");

        if (control.PagoAplicado != null)
            return Error(422, "La factura tiene pagos aplicados y no puede editarse.");

        // The client is checked only when a positive id is sent; null or zero skips the check.
        if (s.ClienteId is > 0)
        {
            int? cliente = await FacturasModificarDatos.ObtenerClienteIdAsync(db, tx, s.ClienteId.Value);
            if (!cliente.HasValue)
                return Error(422, $"El cliente con ID '{s.ClienteId.Value}' no existe.");
        }
        return null;
    }

    /// <summary>Resuelve la clave de moneda del modelo a su MonedaId numérico.</summary>
    private static async Task<long?> ObtenerMonedaIdAsync(IDbConnection db, IDbTransaction tx, string monedaCode)
    {
        // Null or empty code gives null without touching the database.
        if (string.IsNullOrEmpty(monedaCode)) return null;

        long? monedaIdLocal = null;
        try
        {
            // Database lookup first; any exception is swallowed so the static mapping below can
            // still be tried.
            monedaIdLocal = await FacturasModificarDatos.ObtenerMonedaIdPorCodigoAsync(db, tx, monedaCode);
        }
        catch { /* fallback abajo */ }

        // Falls back to MonedaSatACatalogo when the lookup failed or gave zero or less; if that is
        // also not positive, null is returned, e.g. lookup 0 and mapping 0 give null.
        if (monedaIdLocal is not > 0)
            monedaIdLocal = MonedaSatACatalogo.MonedaIdDbPara(monedaCode);
        return monedaIdLocal is > 0 ? monedaIdLocal : null;
    }

    /// <summary>
    /// Inserta o actualiza los datos CFD del documento (MetodoPago/FormaPago/UsoCfdi/Régimen/Exportación).
    /// Si aún no existen, completa los faltantes con los datos del receptor.
    /// </summary>
    private static async Task<int> GuardarDatosCfdAsync(
        IDbConnection db,
        IDbTransaction tx,
        FacturasModificarDatos.EsquemaCfd esquemaCfd,
        SolicitudEdicionFactura s,
        ILogger logger)
    {
        long docId = s.DocumentId;

        // With no CFD row yet, a full row is inserted with every field filled; otherwise only an
        // update with the request values is run.
        if (await FacturasModificarDatos.ContarDocumentoCfdAsync(db, tx, docId) == 0)
        {
            dynamic? receptor = await FacturasModificarDatos.ObtenerDatosReceptorAsync(db, tx, docId);
            // Each value comes from the request, then the receptor, then a fixed literal. Only
            // null falls through: an empty string sent in the request is kept as it is.
            string metodoPago = s.MetodoPago ?? (receptor?.MetodoPago as string) ?? "PUE";
            string formaPago = s.FormaPago ?? (receptor?.FormaPago as string) ?? "99";
            string usoCfdi = s.UsoCfdi ?? (receptor?.UsoCFDI as string) ?? "";
            string regimenReceptor = s.RegimenReceptor ?? "";
            string exportacion = s.Exportacion ?? "01";
            string rfc = receptor?.RFC as string ?? "";

            // An empty or blank use code is chosen by RFC: S01 when EsRfcPublicoGeneral accepts
            // the RFC, G03 otherwise. A blank code sent in the request ends up here too.
            if (string.IsNullOrWhiteSpace(usoCfdi))
                usoCfdi = FacturasModificarDatos.EsRfcPublicoGeneral(rfc) ? "S01" : "G03";
            // The receptor regime is filled only for an RFC that EsRfcPublicoGeneral accepts; any
            // other RFC keeps an empty value.
            if (string.IsNullOrWhiteSpace(regimenReceptor) && FacturasModificarDatos.EsRfcPublicoGeneral(rfc))
                regimenReceptor = "616";

            try
            {
                int insertadas = await FacturasModificarDatos.InsertarDocumentoCfdAsync(
                    db, tx, esquemaCfd, docId, rfc, metodoPago, formaPago, usoCfdi, regimenReceptor, exportacion);
                logger.LogInformation("Datos CFD insertados para doc {DocId}", docId);
                return insertadas;
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Error insertando datos CFD para doc {DocId}: {Mensaje}", docId, ex.Message);
                throw;
            }
        }

        try
        {
            // The request values go to the update as received, nulls included.
            return await FacturasModificarDatos.ActualizarDocumentoCfdAsync(
                db, tx, esquemaCfd, docId, s.MetodoPago, s.FormaPago, s.UsoCfdi, s.RegimenReceptor, s.Exportacion);
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Error actualizando datos CFD para doc {DocId}", docId);
            throw;
        }
    }

    /// <summary>
    /// Elimina las partidas anteriores (y sus impuestos/filas SAT), inserta las nuevas y
    /// recalcula los totales del documento.
    /// </summary>
    private static async Task<ConteoPartidas> ReemplazarPartidasAsync(
        IDbConnection db,
        IDbTransaction tx,
        long docId,
        IEnumerable<PartidaEdicion> partidas,
        long? requestedMonedaId,
        bool tieneItemCFDiSAT,
        ILogger logger)
    {
        var conteo = new ConteoPartidas();

        // ItemCFDiSAT rows are removed only when that table exists, and a failure here is only
        // logged.
        if (tieneItemCFDiSAT)
        {
            try
            {
                await FacturasModificarDatos.EliminarItemsCfdiSatAsync(db, tx, docId);
            }
            catch (Exception ex)
            {
                logger.LogWarning(ex, "No se pudieron eliminar los ItemCFDiSAT del doc {DocId}", docId);
            }
        }

        // Line taxes and SAT rows for the document are removed before the lines they belong to;
        // unlike the ItemCFDiSAT step, failures here abort the edit.
        await FacturasModificarDatos.EliminarImpuestosPartidasAsync(db, tx, docId);
        await FacturasModificarDatos.EliminarPartidasSatAsync(db, tx, docId);

        // Product-to-withholding-type pairs, keyed by product id; when a product appears more than
        // once only its first type is kept. Queried before the old lines are deleted below.
        var tipoConRetencionPorProducto =
            (await FacturasModificarDatos.CatalogosRetencionPorProductoAsync(db, tx, docId))
                .GroupBy(x => x.Item1)
                .ToDictionary(g => g.Key, g => g.First().Item2);

        // The number of deleted lines is reported back as partidasBorradas.
        conteo.Borradas = await FacturasModificarDatos.EliminarPartidasAsync(db, tx, docId);

        long effectiveCurrencyId;
        // A currency resolved from the request wins; otherwise the document's stored currency is
        // used, and 3 when that is missing or not positive.
        if (requestedMonedaId is > 0)
        {
            effectiveCurrencyId = requestedMonedaId.Value;
        }
        else
        {
            long? monedaDocumento = await FacturasModificarDatos.ObtenerMonedaDocumentoAsync(db, tx, docId);
            effectiveCurrencyId = monedaDocumento is > 0 ? monedaDocumento.Value : 3L;
        }

        var acumulado = new AcumuladoPartidas();
        // Line numbers start at 1 and follow the order the lines were sent.
        var lineNum = 1;
        foreach (var partida in partidas)
        {
            await InsertarPartidaAcumularAsync(
                db, tx, docId, partida, lineNum, effectiveCurrencyId,
                tipoConRetencionPorProducto, tieneItemCFDiSAT, acumulado, conteo, logger);
            lineNum++;
        }

        // Totals come only from the accumulator filled by this loop, never from rows read back
        // from the database.
        await ActualizarTotalesFacturaAsync(db, tx, docId, acumulado, logger);
        return conteo;
    }

    /// <summary>
    /// Inserta una partida normal más, si aplica, su fila en PartidasSAT y las retenciones
    /// correspondientes. Acumula SubTotal/Impuestos/Descuento/Retenciones.
    /// </summary>
    private static async Task InsertarPartidaAcumularAsync(
        IDbConnection db,
        IDbTransaction tx,
        long docId,
        PartidaEdicion p,
        int lineNum,
        long effectiveCurrencyId,
        Dictionary<long, int> tipoConRetencionPorProducto,
        bool tieneItemCFDiSAT,
        AcumuladoPartidas acum,
        ConteoPartidas conteo,
        ILogger logger)
    {
        long productId = p.ProductoId;
        string clave = p.Clave;
        string descripcion = p.Descripcion;

        string tipoImp = p.TipoImpuesto;
        string objetoImp = p.ObjetoImpuesto;
        string claveUnidad = p.ClaveUnidad;
        string unidad = p.Unidad;
        decimal unidades = p.Cantidad;
        decimal precio = p.Precio;
        decimal descuento = p.Descuento;

        // Case-insensitive match; a TRASLADO line skips the withholding type override, the tax
        // rules and all withholdings.
        bool esTraslado = string.Equals(tipoImp, "TRASLADO", StringComparison.OrdinalIgnoreCase);

        // A blank description falls back to the product key for the stored text and error
        // messages.
        string desc = string.IsNullOrWhiteSpace(descripcion) ? clave : descripcion;
        // tasaExplicita is null when the line carries no usable explicit rate; the product rate is
        // used in that case.
        var (tasaExplicita, porcentajeIva, porcentajeIeps) = FacturasModificarDatos.NormalizarIvaIepsPartida(
            tipoImp, p.TasaIeps, p.TaxPerc);

        // An id of 0 means no product was sent; the key is then looked up in the catalog, and if
        // that fails too the line throws.
        if (productId == 0 && !string.IsNullOrWhiteSpace(clave))
        {
            var encontrado = await FacturasModificarDatos.ObtenerProductoIdPorClaveAsync(db, tx, clave);
            if (encontrado.HasValue) productId = encontrado.Value;
        }

        if (productId == 0)
        {
            logger.LogWarning(
                "Partida sin ProductoId válido clave={Clave} descripcion={Descripcion}.",
                clave, descripcion);
            // This message is returned to the caller, since InvalidOperationException text reaches
            // the response.
            throw new InvalidOperationException(
                $"No se pudo resolver el producto: la clave '{clave}' no existe en Productos (descripción: '{descripcion}')."
                + " Verifique el catálogo de productos.");
        }

        dynamic? producto = await FacturasModificarDatos.ObtenerProductoAsync(db, tx, productId);
        // A product with no TasaIva gets 0.16, and the value is passed through NormalizarTasa; a
        // missing ImpuestoId becomes 14.
        decimal tasaProducto = producto?.TasaIva != null ? Convert.ToDecimal(producto.TasaIva) : 0.16m;
        tasaProducto = FacturasModificarDatos.NormalizarTasa(tasaProducto);
        int tipoImpuestoId = producto?.ImpuestoId != null ? Convert.ToInt32(producto.ImpuestoId) : 14;
        string claveUnidadProducto = (string)(producto?.ClaveUnidad ?? "");
        string unidadProducto = (string)(producto?.Unidad ?? "");

        // Explicit rate wins; otherwise the product rate is used.
        decimal tasa = tasaExplicita.GetValueOrDefault(tasaProducto);
        // A zero rate with no explicit rate is filled from the catalog percent, e.g. a catalog
        // value of 8 becomes 0.08; a missing or zero catalog value leaves 0.
        if (!tasaExplicita.HasValue && tasa == 0m && tipoImpuestoId > 0)
        {
            var tasaCatalogo = await FacturasModificarDatos.TasaImpuestoPorIdAsync(db, tx, tipoImpuestoId);
            if (tasaCatalogo.HasValue && tasaCatalogo.Value > 0m)
                tasa = tasaCatalogo.Value / 100m;
        }

        // With an explicit rate the normalized percentage is kept; otherwise it is the final rate
        // in percent, e.g. 0.16 gives 16.
        if (!tasaExplicita.HasValue)
            porcentajeIva = tasa * 100m;

        int tipoImpuesto = tipoImpuestoId;
        // The product's withholding type replaces the tax type only when it differs and its
        // catalog percent matches the line rate within 0.0001, e.g. 16 / 100 = 0.16 against a rate
        // of 0.16.
        if (!esTraslado
            && tipoConRetencionPorProducto.TryGetValue(productId, out int tipoRetencion)
            && tipoRetencion != tipoImpuestoId)
        {
            var tasaRetencionCatalogo = await FacturasModificarDatos.TasaRetencionPorIdAsync(db, tx, tipoRetencion);
            if (tasaRetencionCatalogo.HasValue
                && Math.Abs(tasaRetencionCatalogo.Value / 100m - tasa) < 0.0001m)
                tipoImpuesto = tipoRetencion;
        }

        if (!esTraslado)
        {
            // The tax rules are listed again for every non-TRASLADO line and can still change the
            // type chosen above.
            var reglas = await FacturasModificarDatos.ListarReglasImpuestoAsync(db, tx);
            tipoImpuesto = FacturasModificarDatos.ResolverTipoImpuestoPartida(
                reglas.ToList(), tipoImpuesto, tasa, tipoImp, desc);
        }

        // Withholdings are listed for the final tax type; TRASLADO lines get an empty list.
        var retenciones = esTraslado
            ? new List<(long, int, string, decimal)>()
            : (await FacturasModificarDatos.ListarRetencionesPorTipoAsync(db, tx, tipoImpuesto)).ToList();

        // Any withholding with a zero or negative percent stops the whole edit, naming the first
        // one found.
        if (retenciones.Any(r => r.Item4 <= 0m))
            throw new InvalidOperationException(
                "La retención '" + retenciones.First(r => r.Item4 <= 0m).Item3 + "' no tiene una tasa válida.");

        // A blank unit key or unit name from the line falls back to the product's value.
        if (string.IsNullOrWhiteSpace(claveUnidad)) claveUnidad = claveUnidadProducto;
        if (string.IsNullOrWhiteSpace(unidad)) unidad = unidadProducto;

        // Quantity must be positive, price and discount non-negative, and the discount no larger
        // than the gross amount, e.g. 2 × 100 allows a discount up to 200.
        if (unidades <= 0m || precio < 0m || descuento < 0m || descuento > unidades * precio)
            throw new InvalidOperationException(
                "Cantidad, precio o descuento inválidos en la partida '" + desc + "'.");

        decimal importe = unidades * precio;
        var subTotPartida = importe - descuento;
        // Tax is on the discounted amount, rounded per line away from zero: 2 × 100 with discount
        // 20 and rate 0.16 gives 180 × 0.16 = 28.80.
        decimal impuestosCalculados = Math.Round(subTotPartida * tasa, 2, MidpointRounding.AwayFromZero);

        // The gross 200, not the net 180, goes into SubTotal; the 20 goes into Descuento
        // separately.
        acum.SubTotal += importe;
        acum.Impuestos += impuestosCalculados;
        acum.Descuento += descuento;

        long partidaInsertada;
        decimal porcentajeDescuento;
        try
        {
            // Discount as a fraction of the gross amount, e.g. 20 / 200 = 0.1; a zero gross amount
            // gives 0.
            porcentajeDescuento = unidades * precio > 0m ? descuento / (unidades * precio) : 0m;
            var filaPartidas = new FacturasModificarDatos.PartidaFila(
                docId,
                productId,
                desc,
                clave,
                unidades,
                precio,
                subTotPartida,
                lineNum,
                tasa,
                tipoImpuesto,
                effectiveCurrencyId,
                objetoImp,
                claveUnidad,
                unidad,
                porcentajeDescuento,
                p.Comentario);
            partidaInsertada = await FacturasModificarDatos.InsertarPartidaAsync(db, tx, filaPartidas);
            conteo.Insertadas++;

            // A failed discount and tax adjustment is only logged, while a failed insert of the
            // line itself is rethrown below.
            if (descuento > 0 && partidaInsertada > 0)
            {
                try
                {
                    await FacturasModificarDatos.AjustarDescuentoPartidaCompensandoImpuestoAsync(
                        db, tx, docId, partidaInsertada, porcentajeDescuento, descuento);
                }
                catch (Exception ex)
                {
                    logger.LogWarning(ex,
                        "No se pudo ajustar descuento/impuesto tras insertar partida DocId={DocId} lineNum={LineNum}",
                        docId, lineNum);
                }
            }
        }
        catch (Exception ex)
        {
            logger.LogError(ex,
                "Error insertando partida DocId={DocId} lineNum={LineNum}", docId, lineNum);
            throw;
        }

        // Solo se inserta en PartidasSAT si existe la tabla ItemCFDiSAT.
        if (tieneItemCFDiSAT && partidaInsertada > 0)
        {
            try
            {
                var filaSat = new FacturasModificarDatos.PartidaSatFila(
                    partidaInsertada,
                    unidades,
                    unidad,
                    clave,
                    desc,
                    precio,
                    subTotPartida,
                    porcentajeIva,
                    porcentajeIeps,
                    productId,
                    p.ClaveProdServ,
                    claveUnidad,
                    descuento,
                    objetoImp);
                await FacturasModificarDatos.InsertarPartidaSatAsync(db, tx, filaSat);
                conteo.SatInsertadas++;
            }
            catch (Exception ex)
            {
                logger.LogError(ex,
                    "Error insertando nueva partida en PartidasSAT DocId={DocId} PartidaId={PartidaId}",
                    docId, partidaInsertada);
                throw;
            }
        }

        // Without a positive line id no tax or withholding rows are written, though this line's
        // amounts are already in the accumulator and still count in the totals.
        if (partidaInsertada <= 0)
            return;

        // Rate in percent, rounded to two decimals, used to find the tax id and to build its name;
        // 12 is kept when the lookup fails or finds nothing positive.
        decimal tasaPorcentaje = Math.Round(tasa * 100m, 2);
        long impuestoId = 12;
        try
        {
            var impuestoEncontrado = await FacturasModificarDatos.ObtenerIdImpuestoPorTasaAsync(db, tx, tasaPorcentaje);
            if (impuestoEncontrado.HasValue && impuestoEncontrado.Value > 0)
                impuestoId = impuestoEncontrado.Value;
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex,
                "No se pudo resolver el impuesto para la tasa {Tasa} DocId={DocId}", tasaPorcentaje, docId);
        }

        // The name joins the type with the percent written with up to two decimals and no trailing
        // zeros, e.g. rate 0.08 on a non-TRASLADO line gives IVA 8%.
        string tipoTraslado = esTraslado ? "TRASLADO" : "IVA";
        string nombreImpuesto = tipoTraslado + " "
                                + tasaPorcentaje.ToString("0.##", CultureInfo.InvariantCulture) + "%";
        await FacturasModificarDatos.InsertarImpuestoPartidaAsync(
            db, tx, docId, partidaInsertada, tipoImpuesto, impuestoId, impuestosCalculados,
            nombreImpuesto, tipoTraslado, subTotPartida, tasa);

        foreach (var retencion in retenciones)
        {
            // The catalog percent becomes a fraction rounded to six decimals, e.g. 4 gives 0.04,
            // and then 180 × 0.04 = 7.20 is withheld.
            decimal tasaRetencion = Math.Round(retencion.Item4 / 100m, 6);
            decimal importeRetencion = Math.Round(subTotPartida * tasaRetencion, 2, MidpointRounding.AwayFromZero);
            var (nombreRetencion, tipoRetencionTexto) =
                FacturasModificarDatos.ResolverNombreRetencion(retencion.Item2, retencion.Item3);

            await FacturasModificarDatos.InsertarRetencionPartidaAsync(
                db, tx, docId, partidaInsertada, tipoImpuesto, retencion.Item1, importeRetencion,
                nombreRetencion, tipoRetencionTexto, subTotPartida, tasaRetencion);

            acum.Retenciones += importeRetencion;
            // Acumular por nombre de retención para el desglose de ImpuestosTotales.
            acum.RetencionPorNombre[nombreRetencion] =
                (acum.RetencionPorNombre.TryGetValue(nombreRetencion, out var previo) ? previo : 0m)
                + importeRetencion;

            // The SAT row is updated only for withholding kinds 1 and 3, with a flag that is true
            // for 3.
            if (tieneItemCFDiSAT && (retencion.Item2 == 1 || retencion.Item2 == 3))
                await FacturasModificarDatos.ActualizarRetencionPartidaSatAsync(
                    db, tx, partidaInsertada, retencion.Item2 == 3, retencion.Item4, importeRetencion);
        }
    }

    /// <summary>Actualiza Totales y regenera ImpuestosTotales a partir del acumulado de partidas.</summary>
    private static async Task ActualizarTotalesFacturaAsync(
        IDbConnection db, IDbTransaction tx, long docId, AcumuladoPartidas acum, ILogger logger)
    {
        try
        {
            // Total = gross − discount + tax − withholdings, e.g. 200 − 20 + 28.80 − 7.20 =
            // 201.60; with 50 already paid the balance stored is 151.60.
            decimal totalDoc = acum.SubTotal - acum.Descuento + acum.Impuestos - acum.Retenciones;

            decimal abonado = (await FacturasModificarDatos.ObtenerImporteAbonadoAsync(db, tx, docId))
                .GetValueOrDefault();
            var totales = new FacturasModificarDatos.Totales(
                acum.SubTotal,
                acum.Impuestos,
                acum.Descuento,
                totalDoc,
                totalDoc - abonado,
                FacturasModificarDatos.ImporteConLetra(Math.Round(totalDoc, 2), "Moneda Nacional"),
                acum.Retenciones);
            await FacturasModificarDatos.ActualizarTotalesAsync(db, tx, docId, totales);

            // ImpuestosTotales is rebuilt only when the Variables table exists; its old rows are
            // always deleted, and new ones are written only when the tax sum is positive.
            if (await FacturasModificarDatos.ExisteTablaAsync(db, tx, "Variables"))
            {
                await FacturasModificarDatos.EliminarImpuestosTotalesAsync(db, tx, docId);
                if (acum.Impuestos > 0m)
                {
                    // At most the first ten line tax rows feed the breakdown.
                    var impuestosPartidas =
                        (await FacturasModificarDatos.ListarImpuestosPartidasAsync(db, tx, docId))
                            .Take(10)
                            .ToList();
                    // The figure passed with the breakdown is tax plus withholdings, e.g. 28.80 +
                    // 7.20 = 36.00.
                    await FacturasModificarDatos.InsertarImpuestosTotalesAsync(
                        db, tx, docId,
                        FacturasModificarDatos.ConstruirImpuestosTotales(impuestosPartidas, acum.RetencionPorNombre),
                        acum.Impuestos + acum.Retenciones);
                }
            }
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Error actualizando totales de la factura docId={DocId}", docId);
            throw;
        }
    }

    /// <summary>
    /// Resuelve el régimen fiscal del documento (si no se envía y la factura no está timbrada,
    /// se toma del cliente) y lo inserta o actualiza en DoctRow.
    /// </summary>
    private static async Task LimpiarYPoblarRegimenDoctRowAsync(
        IDbConnection db, IDbTransaction tx, long docId, string? regimenSat, ILogger logger)
    {
        try
        {
            // A regime sent in the request is trimmed and used as is, with no stamp check or
            // client lookup.
            string regimenValor = (regimenSat ?? "").Trim();

            bool timbradaCfdi = false;
            if (string.IsNullOrWhiteSpace(regimenValor))
            {
                try
                {
                    // The stamp is looked up only when no regime was sent; SQL errors 207 and 208
                    // count as not stamped, any other error propagates.
                    timbradaCfdi = !string.IsNullOrEmpty(
                        await FacturasModificarDatos.ObtenerUuidTimbradoAsync(db, tx, docId));
                }
                catch (SqlException ex) when (ex.Number == 207 || ex.Number == 208)
                {
                    timbradaCfdi = false;
                }
            }

            // An unstamped document without a sent regime takes it from the client via
            // ResolverRegimenFiscal; a null result stops the edit with a message that reaches the
            // caller.
            if (string.IsNullOrWhiteSpace(regimenValor) && !timbradaCfdi)
            {
                dynamic? documento = await FacturasModificarDatos.ObtenerClienteDocumentoAsync(db, tx, docId);
                string regimenCliente = ((string)(documento?.RegimenFiscal ?? "")).Trim();
                string rfcCliente = ((string)(documento?.Rfc ?? "")).Trim();
                string? regimenResuelto = FacturasModificarDatos.ResolverRegimenFiscal(regimenCliente, rfcCliente);
                if (regimenResuelto == null)
                {
                    string nombreCliente = ((string)(documento?.Nombre ?? "")).Trim();
                    throw new InvalidOperationException(
                        $"El cliente '{nombreCliente}' no tiene un régimen fiscal válido ('{regimenCliente}')."
                        + " Capture el régimen fiscal antes de guardar.");
                }
                regimenValor = regimenResuelto;
            }

            // Despite its name this holds two conditions: a non-blank regime and an existing
            // DoctRow table. A stamped document with no sent regime keeps it blank and returns
            // without writing.
            bool existeTabla = !string.IsNullOrWhiteSpace(regimenValor);
            if (existeTabla)
                existeTabla = await FacturasModificarDatos.ExisteTablaAsync(db, tx, "DoctRow");
            if (!existeTabla)
                return;

            var columnas = await FacturasModificarDatos.ObtenerColumnasAsync(db, tx, "DoctRow");
            // DoctRow is written only when it has both DocumentId and RegimenFiscal columns;
            // otherwise the step is skipped silently.
            if (!columnas.Contains("DocumentId") || !columnas.Contains("RegimenFiscal"))
                return;

            // Inserts when the document has no row yet, otherwise updates the existing one.
            if (await FacturasModificarDatos.ContarRegimenDoctRowAsync(db, tx, docId) == 0)
            {
                await FacturasModificarDatos.InsertarRegimenDoctRowAsync(db, tx, docId, regimenValor);
                logger.LogInformation("Régimen insertado en DoctRow doc {DocId}: {Regimen}", docId, regimenValor);
            }
            else
            {
                await FacturasModificarDatos.ActualizarRegimenDoctRowAsync(db, tx, docId, regimenValor);
                logger.LogInformation("Régimen actualizado en DoctRow doc {DocId}: {Regimen}", docId, regimenValor);
            }
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Error al procesar el régimen fiscal para doc {DocId}", docId);
            throw;
        }
    }
}
