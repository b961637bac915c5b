/*
 * The helpers the product pieces call, written from their callers: the user's warehouse scope
 * (carried from ProductosSDKController.PreciosMasivo.cs, read through SucursalesAutorizadas), the type filter
 * (carried from ProductosSDKController.cs), the SAT-key check (carried from ProductosSDKController.Documentos.cs),
 * the product audit log (BitacoraProducto) and thin joins
 * to the module's data classes.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection;
using System.Text.RegularExpressions;
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public partial class ProductosSDKController
{
    /// <summary>Bodegas del alcance del usuario: (0, vacía) si no hay alcance; (1, ids) si lo hay.</summary>
    async Task<(int nivel, List<int> depositosIds)> ScopeDepotsAsync()
    {
        var cache = (IMemoryCache)HttpContext.RequestServices.GetService(typeof(IMemoryCache))!;
        var bodegas = await SucursalesAutorizadas.ObtenerAsync(User, _csAccessor, cache);
        return bodegas == null ? (0, new List<int>()) : (1, bodegas.ToList());
    }

    /// <summary>Filtro del front (tipo=1..5) → TYPESERV. "Todos" = sin filtro.</summary>
    private static int? TipoParaFiltro(string? tipo) =>
        string.Equals(tipo, "1", StringComparison.Ordinal) ? 4
      : string.IsNullOrWhiteSpace(tipo) ? null
      : -1;

    private static HashSet<long> TiposProductoValidos => TiposProducto.Validos;

    /// <summary>Key of the bulk-change preview tokens: one per process, like the cache the tickets live in.</summary>
    private static readonly byte[] _masivoHmacKey = System.Security.Cryptography.RandomNumberGenerator.GetBytes(32);

    private static string EscLikeSat(string s) => ProductosConsultasDatos.EscLike(s);

    private static string NormalizarNombre(string? nombre) => ImportExcelReglas.NombreNormal(nombre ?? "");

    /// <summary>Cache key prefix of the bulk-price preview tickets.</summary>
    private const string CachePrefijo = "productos-sdk:masivo-precios:";

    /// <summary>How long a bulk-change preview token stays valid (the source names no value).</summary>
    private static readonly TimeSpan _masivoTokenTtl = TimeSpan.FromMinutes(10);

    private static int ClampLimite(int valor, int minimo, int maximo) => Math.Clamp(valor, minimo, maximo);

    /// <summary>Maximum length of text characteristic columns; their sizes are not in the source.</summary>
    private static readonly Dictionary<string, int> LongitudMaxCaract = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>Whether the discontinued mirror columns (site and unit) exist on the table the bulk change writes.</summary>
    private static async Task<(bool Cps, bool Cu)> ColumnasOpcionalesDisponiblesAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        var r = await db.QueryFirstAsync<(int Cps, int Cu)>(
            "SELECT CASE WHEN COL_LENGTH('dbo.Ecp_Productos','DESCONTINUADO_CPS') IS NULL THEN 0 ELSE 1 END, CASE WHEN COL_LENGTH('dbo.Ecp_Productos','DESCONTINUADO_CU') IS NULL THEN 0 ELSE 1 END");
        return (r.Cps == 1, r.Cu == 1);
    }

    private static Task<(string? Aviso, int Total, IEnumerable<dynamic>? Muestra)> ObtenerConjunto(string cs, string where, object whereArgs,
        string campos, int limite, Func<SqlConnection, Task<string?>> validar) =>
        ProductosMasivosDatos.PreviewCaractAsync(cs, where, whereArgs, campos, limite, validar);

    /// <summary>The SAT keys a bulk characteristic change sets must have the right form and exist in the catalogue.</summary>
    private static async Task<string?> ValidarValoresCaractAsync(SqlConnection db, SqlTransaction? tx, MasivoCaractReq req)
    {
        string? Valor(string campo) => req.Cambios?.FirstOrDefault(c => c != null && string.Equals(c.Campo, campo, StringComparison.OrdinalIgnoreCase))?.ValorTexto;
        return await ValidarClavesSatCoreAsync(Valor("ClaveProdServ"), c => ProductosEdicionDatos.ClaveProdServExisteAsync(db, c, tx),
            Valor("ClaveUnidad"), c => ProductosEdicionDatos.ClaveUnidadExisteAsync(db, c, tx));
    }

    /// <summary>Consumes the preview ticket of a bulk-price run: its total when the token exists and
    /// belongs to the same request, else null. A token serves once.</summary>
    private int? TryConsumirTokenMasivo(string token, string canon)
    {
        var cache = HttpContext.RequestServices.GetRequiredService<IMemoryCache>();
        if (!cache.TryGetValue(CachePrefijo + token, out MasivoPreviewTicket? ticket) || ticket is null || ticket.Canon != canon)
            return null;
        cache.Remove(CachePrefijo + token);
        return ticket.Total;
    }

    /// <summary>Columns a bulk characteristic change writes besides the requested ones (type → site-only sale, discontinued mirrors).</summary>
    private static readonly HashSet<string> CamposCaractDerivados = new(StringComparer.OrdinalIgnoreCase)
        { "SOLO_VENTA_SITE", "DESCONTINUADO_CPS", "DESCONTINUADO_CU" };

    private Task RegistrarBitacoraProductoAsync(string maestro, long? idMaestro, string? productKey,
        IEnumerable<BitacoraProductoCambio>? cambios) =>
        BitacoraProducto.RegistrarAsync(_connectionString, HttpContext, _logger, maestro, idMaestro, productKey, cambios);

    private Task RegistrarBitacoraProductoAsync(string evento, long? productoId, string? productKey,
        IEnumerable<BitacoraProductoCambio>? cambios, long? lote = null) =>
        BitacoraProducto.RegistrarAsync(_connectionString, HttpContext, _logger, evento, productoId, productKey, cambios, lote);

    private Task RegistrarBitacoraProductoAsync(string accion, string? skuProducto, long? idProducto,
        IEnumerable<BitacoraProductoCambio> cambios, int idLoteImportacion) =>
        RegistrarBitacoraProductoAsync(accion, idProducto, skuProducto, cambios, idLoteImportacion);

    /// <summary>The log stamps its own time: the UTC ticks the import passes are not stored.</summary>
    private Task RegistrarBitacoraProductoAsync(string accion, long? productId, string? productKey,
        IEnumerable<BitacoraProductoCambio> cambios, object? tsUtcTicks) =>
        RegistrarBitacoraProductoAsync(accion, productId, productKey, cambios, null);

    /// <summary>Codes named in the JSON import's summary log entry, and products that get their own entry;
    /// the source does not give these limits (0: none).</summary>
    private const int LimiteRespuesta = 0;
    private const int MaxProductosAfectados = 0;

    private Task RegistrarBitacoraProductoAsync(string accion, long? productId, string? productKey,
        BitacoraProductoCambio cambio) =>
        RegistrarBitacoraProductoAsync(accion, productId, productKey, new[] { cambio });

    private static List<BitacoraProductoCambio> ConstruirDetalleCambios((string, object, object)[] campos) =>
        BitacoraProducto.Diff(campos.Select(c => (c.Item1, (object?)c.Item2, (object?)c.Item3)).ToArray());

    private static List<BitacoraProductoCambio> BuildProductBitacoraChanges(params (string, object, object)[] campos) =>
        ConstruirDetalleCambios(campos);

    private static List<BitacoraProductoCambio> ConstruirCambiosBitacora((string, object, object)[] campos) =>
        ConstruirDetalleCambios(campos);

    /// <summary>Clave del tipo de impuesto en el catálogo; null si el id no existe.</summary>
    private static Task<string?> ObtenerClaveSatDeCatalogoAsync(string cs, long taxTypeId) =>
        ProductosImpuestosDatos.NombreTipoImpuestoAsync(cs, taxTypeId);

    private static Task<double?> ObtenerTaxPercDefaultCatalogoAsync(string cs, long taxTypeId) =>
        ProductosImpuestosDatos.TasaIvaDelTipoAsync(cs, taxTypeId);

    /// <summary>The source names no rate per SAT key, so without a catalogue rate no rate check is made.</summary>
    private static decimal? ObtenerTasaPermitidaPorClaveSat(string? claveSat) => null;

    private static Task<bool> EsImpuestoDeRetencionAsync(string cs, long taxTypeId) =>
        ProductosImpuestosDatos.TipoImpuestoIncluyeRetencionAsync(cs, taxTypeId);

    private static Task<(ImpuestoBasePrevio? Prev, int MovID)> ObtenerDetalleImpuestosBaseAsync(string cs, long id, ImpuestosBaseValores valores) =>
        ProductosImpuestosDatos.GuardarImpuestosBaseAsync(cs, id, valores);

    private static Task<(int filas, ProductoLogisticaPrevio? previo)> ObtenerDetalleLogisticaProductoAsync(string cs, long id, ProductoLogisticaValores valores) =>
        ProductosEdicionDatos.GuardarLogisticaAsync(cs, id, valores);

    private static Task<ProductoTipoActual?> ObtenerTipoActualAsync(string cs, long id) =>
        ProductosEdicionDatos.TipoActualAsync(cs, id);

    private static Task<bool> TieneMovimientosAsync(string cs, long id) =>
        ProductosEdicionDatos.TieneMovimientosAsync(cs, id);

    private static Task<int> ContarComponentesAsync(string cs, long id) =>
        ProductosEdicionDatos.ComponentesAsync(cs, id);

    private static Task<(ResultadoGeneral Resultado, ProductoGeneralPrevio? Previo)> ActualizarGeneralAsync(
        string cs, long id, ProductoGeneralValores valores) =>
        ProductosEdicionDatos.GuardarGeneralAsync(cs, id, valores);

    /// <summary>Formato y existencia en catálogo de las claves SAT. Devuelve un mensaje de error o null.</summary>
    private static Task<string> ValidarClavesSatAsync(string cs, string? claveProdServ, string? claveUnidad) =>
        ValidarClavesSatCoreAsync(claveProdServ!, c => ProductosEdicionDatos.ClaveProdServExisteAsync(cs, c),
            claveUnidad!, c => ProductosEdicionDatos.ClaveUnidadExisteAsync(cs, c));

    private static Task<string> ValidarClavesSatAsync(SqlConnection db, string? claveProdServ, string? claveUnidad, SqlTransaction tx) =>
        ValidarClavesSatCoreAsync(claveProdServ!, c => ProductosEdicionDatos.ClaveProdServExisteAsync(db, c, tx),
            claveUnidad!, c => ProductosEdicionDatos.ClaveUnidadExisteAsync(db, c, tx));

    /// <summary>Documentos del producto (hasta limit) y conteo por estado (vivos, cancelados, borrados).</summary>
    private static async Task<(List<dynamic> Items, Dictionary<string, int> Conteos)> ConsultarDocumentosProductoAsync(
        string cs, long id, int limit, int almacen, List<int> almacenes)
    {
        using var db = new SqlConnection(cs);
        var args = new { id, limit, almacen, almacenes };
        var items = (await db.QueryAsync(ProductosSdkSql.DocumentosProducto, args)).ToList();
        var conteos = (await db.QueryAsync<(string Estado, int Total)>(ProductosSdkSql.DocumentosProductoConteos, args))
            .ToDictionary(c => c.Estado, c => c.Total);
        return (items, conteos);
    }

    /// <summary>Aplica los campos a los productos del filtro; los que tienen existencias no cambian de costeo.</summary>
    private static async Task<(int ConExistencia, int Omitidos)> EjecutarCambiosCaractAsync(SqlConnection db, SqlTransaction tx,
        string where, object whereArgs, List<(string Campo, object Valor)> campos, bool ajustarCosteo)
    {
        var p = new DynamicParameters(whereArgs);
        for (var i = 0; i < campos.Count; i++)
            p.Add($"c{i}", campos[i].Valor);
        var total = await db.ExecuteScalarAsync<int>(ProductosSdkSql.ContarCaract(where), p, tx);
        var conExistencia = ajustarCosteo ? await db.ExecuteScalarAsync<int>(ProductosSdkSql.ConExistenciaCaract(where), p, tx) : 0;
        var filas = await db.ExecuteAsync(ProductosSdkSql.CambiosCaract(where, campos.Select(c => c.Campo).ToArray(), ajustarCosteo), p, tx);
        return (conExistencia, Math.Max(0, total - conExistencia - filas));
    }

    private static async Task<IEnumerable<object>> ConsultarDatosSDKAsync(string cs, int conjunto)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync<object>(ProductosSdkSql.DatosSdk(conjunto));
    }

    private static async Task<IEnumerable<object>> ConsultarAlmacenesHijosAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync<object>(ProductosSdkSql.AlmacenesHijos);
    }

    private static async Task<int> ConsultarDepositosAlcanceAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        return await db.ExecuteScalarAsync<int>(ProductosSdkSql.DepositosAlcance, new { id });
    }

    private static Task RegistrarErrorAccesoAsync(HttpContext context, Exception ex, string accion, string area, int nivel)
    {
        context.RegistrarError(ex, area, accion);
        return Task.CompletedTask;
    }

    private static Task<(object? Producto, List<object> Bodegas)> ConsultarExistenciasProductoAsync(string cs, long id, int filtrar, List<int> deps) =>
        ProductosConsultasDatos.DetalleAsync(cs, id, filtrar, deps);

    private static Task<MatrizPrevia?> ConsultarProductoPorIdAsync(string cs, long id) => ProductosKitMatrizDatos.MatrizPreviaAsync(cs, id);

    private static Task<int> ContarCriteriosMatrizAsync(string cs, long[] criterios) => ProductosKitMatrizDatos.CriteriosExistentesAsync(cs, criterios);

    private static Task<int> ConsultarMatrixComponentCountAsync(string cs, long id) => ProductosEdicionDatos.ComponentesAsync(cs, id);

    private static async Task<bool> ConsultarTieneHijosAsync(string cs, long id) => await ProductosKitMatrizDatos.VariantesVivasAsync(cs, id) > 0;

    private static Task<int> ActualizarMatrixConfigProductoAsync(string cs, long id, bool esMatriz, long criterio1, long criterio2) =>
        ProductosKitMatrizDatos.GuardarMatrizAsync(cs, id, esMatriz, criterio1, criterio2);

    // Carried from ProductosSDKController.Documentos.cs, which stays out of the build.
    /// <summary>
    /// Valida formato y existencia en catálogo de las claves SAT. Devuelve un mensaje de error o null.
    /// </summary>
    private static async Task<string> ValidarClavesSatCoreAsync(
        string claveProdServ,
        Func<string, Task<bool>> existeProdServ,
        string claveUnidad,
        Func<string, Task<bool>> existeUnidad)
    {
        // A null or blank key skips validation for that key.
        var prodServ = (claveProdServ ?? "").Trim();
        if (prodServ.Length > 0)
        {
            // The format check runs before the catalogue lookup: "0101" fails here, while
            // "01010101" goes on to the existence check.
            if (!Regex.IsMatch(prodServ, @"^\d{8}$"))
                return "La clave de producto/servicio SAT debe tener 8 dígitos.";
            if (!await existeProdServ(prodServ))
                return "La clave de producto/servicio SAT '" + prodServ + "' no existe en el catálogo.";
        }

        var unidad = (claveUnidad ?? "").Trim();
        if (unidad.Length > 0)
        {
            // There is no case conversion, so a lowercase key fails this pattern.
            if (!Regex.IsMatch(unidad, @"^[A-Z0-9]{2,3}$"))
                return "La clave de unidad SAT no tiene un formato válido.";
            if (!await existeUnidad(unidad))
                return "La clave de unidad SAT '" + unidad + "' no existe en el catálogo.";
        }

        return null;
    }
}
