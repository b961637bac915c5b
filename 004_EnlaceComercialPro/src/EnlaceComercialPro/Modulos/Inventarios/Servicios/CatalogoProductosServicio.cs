/*
 * Serves the back office's product catalogue and per-customer prices against the current company's
 * SQL Server database, with all SQL delegated to CatalogosRepositorio and every change recorded
 * through LogDb. Reads open a connection per call. Writes that validate ownership, codes or taxes
 * run inside one transaction and roll it back before returning an error result. Audit entries and
 * the reloaded price set are written only after commit, on the same connection but outside the
 * transaction. The product list is enriched on a best-effort basis with stock figures fetched from
 * the bridge service.
 */
using System.Net.Http;
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// CRUD del catálogo de productos + listas de precio por cliente.
/// </summary>
public sealed class CatalogoProductosServicio
{
    /// <summary>
    /// Supplies the connection string per call, so each operation targets whichever company the
    /// context currently resolves.
    /// </summary>
    private readonly ICompanyContext _empresa;
    /// <summary>
    /// Factory for HTTP clients pointed at the bridge, used only to read stock figures for the
    /// list.
    /// </summary>
    private readonly BridgeHttpClientFactory _bridge;
    private readonly ILogger<CatalogoProductosServicio> _logger;

    public CatalogoProductosServicio(
        ICompanyContext empresa,
        BridgeHttpClientFactory bridge,
        ILogger<CatalogoProductosServicio> logger)
    {
        _empresa = empresa;
        _bridge = bridge;
        _logger = logger;
    }

    /// <summary>
    /// Read on every access rather than cached, so each connection opened by this service uses the
    /// context's connection string at that moment.
    /// </summary>
    private string Cs => _empresa.ConnectionString;

    /// <summary>
    /// Lista productos del catálogo y completa cada fila con la existencia que reporta el bridge
    /// (si el bridge no responde, se devuelve la lista sin completar).
    /// </summary>
    public async Task<List<object>> ListaAsync()
    {
        // The connection is not opened here, unlike in the write methods.
        using var conn = new SqlConnection(Cs);
        var rows = await CatalogosRepositorio.ListaAsync(conn);
        var lista = rows.ToList();

        try
        {
            // The three-second timeout caps how long a slow bridge can delay the list; a timeout
            // throws into the catch below.
            var http = _bridge.Create();
            http.Timeout = TimeSpan.FromSeconds(3);
            var resp = await http.GetAsync("api/existencias");
            if (resp.IsSuccessStatusCode)
            {
                // The bridge reply is expected as a JSON object mapping product code to quantity,
                // for example {"A100": 12.5}.
                var existencias = JsonSerializer.Deserialize<Dictionary<string, double>>(await resp.Content.ReadAsStringAsync());
                if (existencias != null)
                {
                    // Rows are treated as dynamic, so each must expose the code column of the list and accept
                    // an existencia assignment; rows whose code has no entry keep their database
                    // value.
                    foreach (object row in lista)
                    {
                        // A null code becomes an empty key, which only matches if the bridge
                        // returns an empty-string code.
                        string clave = Convert.ToString((object)((dynamic)row).code) ?? "";
                        if (existencias.TryGetValue(clave, out double existencia))
                        {
                            ((dynamic)row).existencia = existencia;
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            // Any failure, including one partway through the loop, is only logged, so the list is
            // returned with whatever rows were already filled in.
            _logger.LogWarning(ex, "No se pudieron obtener las existencias del bridge.");
        }

        return lista;
    }

    /// <summary>Catálogo normalizado de impuestos SAT de la empresa.</summary>
    public async Task<ImpuestosEmpresa> ImpuestosAsync()
    {
        using var conn = new SqlConnection(Cs);
        await conn.OpenAsync();
        // Passes no transaction because this read stands alone.
        return await CatalogosRepositorio.ListaImpuestosAsync(conn, null);
    }

    /// <summary>Precios de cliente de un producto (set COMPLETO tras un cambio — no solo la fila afectada).</summary>
    public async Task<IEnumerable<object>> PreciosClienteAsync(long productId)
    {
        using var conn = new SqlConnection(Cs);
        return await CatalogosRepositorio.PreciosPorProductoAsync(conn, productId);
    }

    /// <summary>
    /// Clientes que coinciden con <paramref name="patron"/>.
    /// </summary>
    public async Task<IEnumerable<object>> BuscarClientesAsync(string patron)
    {
        using var conn = new SqlConnection(Cs);
        return await CatalogosRepositorio.BuscarClientesAsync(conn, patron);
    }

    /// <summary>Inserta/actualiza un precio por cliente.</summary>
    public async Task<(ResultadoCatalogo resultado, IEnumerable<object>? precios)> GuardarPrecioClienteAsync(
        long productId, long customerId, decimal precio, HttpContext? ctx)
    {
        // Prices are kept to six decimals, so 12.3456789 is stored and logged as 12.345679.
        precio = Math.Round(precio, 6);

        using var conn = new SqlConnection(Cs);
        await conn.OpenAsync();

        // Both existence checks and the upsert share this transaction, so a rejected request
        // leaves no partial write.
        using var tx = (SqlTransaction)await conn.BeginTransactionAsync();

        // El producto debe pertenecer a esta empresa.
        int owner = await CatalogosRepositorio.ContarProductoAsync(conn, productId, tx, false);
        if (owner == 0)
        {
            await tx.RollbackAsync();
            return (new ResultadoCatalogo(404, "Solo se puede editar un producto de esta empresa."), null);
        }

        int exists = await CatalogosRepositorio.ContarClienteAsync(conn, customerId, tx);
        if (exists == 0)
        {
            await tx.RollbackAsync();
            return (new ResultadoCatalogo(404, "El cliente no existe en esta empresa."), null);
        }

        // Returns the price held before the change, which becomes the audit's old value, and
        // whether a row already exists, which tells the upsert whether to update or insert.
        var (stamped, existe) = await CatalogosRepositorio.ProductoCambioAsync(conn, productId, customerId, tx);

        await CatalogosRepositorio.UpsertPrecioClienteAsync(conn, productId, customerId, precio, existe, tx);

        await tx.CommitAsync();

        // Runs after commit, so a failure in the code lookup or audit write leaves the price
        // saved.
        string? codigoProducto = await CatalogosRepositorio.ObtenerCodigoProductoAsync(conn, productId);
        await LogDb.EscribirCambioAsync(Cs, ctx, _logger, "CustomerPrice", productId, codigoProducto,
            LogDb.Cambios(($"customer_{customerId}_price", stamped, precio)));

        var resultado = new ResultadoCatalogo(200, "Precio guardado", productId);
        return (
            resultado,
            await CatalogosRepositorio.PreciosPorProductoAsync(conn, productId));
    }

    /// <summary>Elimina el precio por cliente y devuelve el set COMPLETO afectado.</summary>
    public async Task<(ResultadoCatalogo resultado, IEnumerable<object>? precios)> EliminarPrecioClienteAsync(
        long productId, long customerId, HttpContext? ctx)
    {
        using var conn = new SqlConnection(Cs);
        await conn.OpenAsync();

        // Read before the delete because the audit entry needs the removed value as its old value.
        double? antes = await CatalogosRepositorio.PrecioAnteriorAsync(conn, productId, customerId);

        // Runs without a transaction; zero affected rows means there was no price to remove, and
        // then nothing is logged.
        int borradas = await CatalogosRepositorio.EliminarPrecioClienteAsync(conn, productId, customerId);
        if (borradas == 0)
        {
            return (new ResultadoCatalogo(404, "El cliente no tiene precio para este producto."), null);
        }

        string? codigoProducto = await CatalogosRepositorio.ObtenerCodigoProductoAsync(conn, productId);
        await LogDb.EscribirCambioAsync(Cs, ctx, _logger, "CustomerPrice", productId, codigoProducto,
            LogDb.Cambios(($"customer_{customerId}_price", antes, null)));

        var resultado = new ResultadoCatalogo(200, "Precio eliminado", productId);
        return (
            resultado,
            await CatalogosRepositorio.PreciosPorProductoAsync(conn, productId));
    }

    /// <summary>
    /// Crea o edita un producto.
    /// </summary>
    public async Task<ResultadoCatalogo> GuardarAsync(ProductoCapturado p, HttpContext? ctx)
    {
        using var conn = new SqlConnection(Cs);
        await conn.OpenAsync();

        // Clave SAT de producto/servicio y clave de unidad.
        string? validacionSat = await CatalogosRepositorio.SatInvalidoAsync(conn, p.ClaveSat, p.ClaveUnidad);
        if (validacionSat != null)
        {
            return new ResultadoCatalogo(400, validacionSat);
        }

        string codigo = p.Codigo;
        string familia = p.Familia;
        string claveunidad = p.ClaveUnidad;

        using var tx = (SqlTransaction)await conn.BeginTransactionAsync();
        try
        {
            // The tax catalogue is read inside the transaction so the chosen tax and the default
            // come from the same snapshot.
            var imp = await CatalogosRepositorio.ListaImpuestosAsync(conn, tx);
            (long id, string nombre, decimal tasa)? impuestoEfectivo = null;
            if (p.ImpuestoId != null)
            {
                var encontrado = imp.Tipos.FirstOrDefault(x => x.Item1 == p.ImpuestoId.Value);
                // FirstOrDefault on a tuple list yields a tuple with a null name when no id
                // matches, so a null name means the requested tax does not exist.
                if (encontrado.Item2 == null)
                {
                    await tx.RollbackAsync();
                    return new ResultadoCatalogo(400, "El impuesto no existe en este catálogo.");
                }
                impuestoEfectivo = encontrado;
            }

            // When the family arrives as an id, it is replaced by that family's stored name; if no
            // name is found, the raw value is kept.
            if (ReglasCatalogoProductos.FamiliaEsId(familia, out var fid))
            {
                string? nombreFamilia = await CatalogosRepositorio.NombreFamiliaAsync(conn, fid, familia, tx);
                if (nombreFamilia != null) familia = nombreFamilia.Trim();
            }
            // An empty family skips the ensure step, so no blank category is created.
            if (familia.Length > 0)
            {
                await CatalogosRepositorio.AsegurarFamiliaAsync(conn, familia, tx);
            }

            ProductoGuardarPrevio? previo = null;
            long pid;
            if (p.EsEdicion)
            {
                previo = await CatalogosRepositorio.PrevioProductoEnEmpresaAsync(conn, p.ProductId, tx);
                // A product is treated as deleted only when DeletedOn is later than 1900-01-01;
                // earlier or equal dates count as active.
                if (previo == null || (previo.DeletedOn.HasValue && previo.DeletedOn.Value > new DateTime(1900, 1, 1)))
                {
                    await tx.RollbackAsync();
                    return new ResultadoCatalogo(404, "Solo se puede editar un producto de esta empresa.");
                }

                // Un código ya asignado no cambia; si no tenía, se toma el capturado si no está repetido.
                string codigoGuardado = (previo.ProductKey ?? "").Trim();
                string codigoFinal = codigoGuardado;
                if (codigoGuardado.Length > 0)
                {
                    // The comparison ignores case, so capturing "abc" for a stored "ABC" passes
                    // and the stored "ABC" is kept.
                    if (codigo.Length > 0 && !string.Equals(codigo, codigoGuardado, StringComparison.OrdinalIgnoreCase))
                    {
                        await tx.RollbackAsync();
                        return new ResultadoCatalogo(400, "No se puede cambiar el código de un producto existente.");
                    }
                }
                else if (codigo.Length > 0)
                {
                    // A product without a code may take the captured one only if no other product
                    // uses it; its own id is excluded from the check.
                    bool dup = await CatalogosRepositorio.CodigoDuplicadoAsync(conn, codigo, p.ProductId, tx);
                    if (dup)
                    {
                        await tx.RollbackAsync();
                        return new ResultadoCatalogo(409, $"Ya existe un producto con el código «{codigo}». Usa otro código.");
                    }
                    codigoFinal = codigo;
                }
                codigo = codigoFinal;

                // A blank unit key on edit keeps the stored one instead of clearing it.
                if (claveunidad.Length == 0) claveunidad = (previo.ClaveUnidad ?? "").Trim();

                await CatalogosRepositorio.ActualizarProductoAsync(conn, p.ProductId, p, codigo, familia, claveunidad,
                    impuestoEfectivo?.id, impuestoEfectivo?.tasa, tx);
                pid = p.ProductId;
            }
            else
            {
                // Null means no product is excluded, so any existing match blocks the insert; the
                // check runs even when the captured code is empty.
                bool dup = await CatalogosRepositorio.CodigoDuplicadoAsync(conn, codigo, null, tx);
                if (dup)
                {
                    await tx.RollbackAsync();
                    return new ResultadoCatalogo(409, $"El código «{codigo}» ya está en uso por otro producto.");
                }

                if (impuestoEfectivo == null)
                {
                    if (imp.DefaultId == null)
                    {
                        await tx.RollbackAsync();
                        return new ResultadoCatalogo(400, "No hay un impuesto predeterminado para esta empresa.");
                    }
                    // First throws if the default id is missing from Tipos; that exception reaches
                    // the catch below, which rolls back and rethrows.
                    impuestoEfectivo = imp.Tipos.First(x => x.Item1 == imp.DefaultId.Value);
                }

                if (claveunidad.Length == 0) claveunidad = ReglasCatalogoProductos.ClaveUnidadPorOmision(p.Tipo);
                // The flag is set only for Tipo 4; the unit name is derived from the type, and the
                // unit key is derived only when none was captured.
                bool esIva0 = p.Tipo == 4;

                pid = await CatalogosRepositorio.InsertarProductoAsync(conn, p, familia, claveunidad,
                    ReglasCatalogoProductos.UnidadPorOmision(p.Tipo),
                    impuestoEfectivo.Value.id, impuestoEfectivo.Value.tasa, esIva0, tx);
            }

            await tx.CommitAsync();

            // On create previo is null, so every old value is logged as null.
            var valoresNuevos = LogDb.Cambios(
                ("code", previo?.ProductKey, codigo),
                ("name", previo?.ProductName, p.Nombre),
                ("price", previo?.PriceList, p.Precio),
                ("category", previo?.Category1, familia),
                ("sat_key", previo?.ClaveProdServ, p.ClaveSat),
                ("unit_key", previo?.ClaveUnidad, claveunidad),
                ("available", previo?.AvailableForSale, p.Disponible),
                ("negative_sale", previo?.CanSaleNegative, p.VentaNegativo),
                ("tax_type", previo?.TaxTypeID, impuestoEfectivo?.id ?? previo?.TaxTypeID));

            await LogDb.EscribirCambioAsync(
                Cs,
                ctx,
                _logger,
                p.EsEdicion ? "ProductUpdate" : "ProductCreate",
                pid,
                codigo,
                valoresNuevos);

            return new ResultadoCatalogo(200, p.EsEdicion ? "Producto actualizado" : "Producto creado", pid);
        }
        catch
        {
            // The catch also receives exceptions from the audit write after commit; the rollback
            // then fails and is ignored, the product stays saved, and the original exception is
            // rethrown.
            try
            {
                await tx.RollbackAsync();
            }
            catch
            {
            }
            throw;
        }
    }
}
