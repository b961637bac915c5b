/*
 * SdkProductosRepository, written from its caller (ProductosSDKController.PreciosMasivo.cs). The bulk price
 * preview and run join ProductosMasivosDatos (PreviewPreciosAsync, EjecutarPreciosAsync: lock, token,
 * recount, update and batch in one transaction). The price lists, a product's detail with its
 * variants and its family read ProductosSdkSql members whose text is not in the source
 * (compile-only, so they do not run here).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios;

/// <summary>
/// Serves the plug-in's product screens with bulk price changes and product, price-list and family
/// reads. The two bulk methods pass every argument straight to ProductosMasivosDatos. The other
/// methods each open their own SqlConnection from the connection string and run one or two Dapper
/// queries whose text comes from ProductosSdkSql. They return the rows as plain objects. No method
/// shares a connection or transaction with another, so each call stands on its own and needs no set
/// order.
/// </summary>
public static class SdkProductosRepository
{
    /// <summary>
    /// Every argument, consumirToken included, goes through unchanged, so the result and any
    /// exception come straight from EjecutarPreciosAsync.
    /// </summary>
    public static Task<MasivoEjecutado> EjecutarMasivoAtomicoAsync(string cs, string campo, string whereValido, string exprEscrita,
        object parametros, decimal valor, string usuario, string operacion, string criterioJson, Func<int?> consumirToken)
        => ProductosMasivosDatos.EjecutarPreciosAsync(cs, campo, whereValido, exprEscrita, parametros, valor, usuario, operacion, criterioJson, consumirToken);

    public static async Task<(int Previos, int Total, IEnumerable<dynamic> Muestra)> PreviewMasivoAsync(string cs, string whereFiltro,
        string whereValido, string campo, string exprEscrita, object parametros, decimal valor, int limite)
    {
        // The tuple is renamed by position: the first value (afectados) becomes Previos, the
        // second (validos) Total and the rows Muestra, with limite passed through unchanged.
        var (afectados, validos, filas) = await ProductosMasivosDatos.PreviewPreciosAsync(cs, whereFiltro, whereValido, campo, exprEscrita, parametros, valor, limite);
        return (afectados, validos, filas);
    }

    public static async Task<IEnumerable<object>> ListarListasPreciosAsync(string cs, int conjunto)
    {
        using var db = new SqlConnection(cs);
        // conjunto picks the statement text and isn't sent as a parameter. The connection is never
        // opened here, which Dapper handles by opening and closing it around the query.
        return await db.QueryAsync<object>(ProductosSdkSql.ListasPrecios(conjunto));
    }

    public static async Task<(object? Padre, List<object> Variantes)> DetalleProductoAsync(string cs, long id, int filtrar, List<int> deps)
    {
        using var db = new SqlConnection(cs);
        // One anonymous object feeds both queries, so both statements see the same id, filtrar and
        // deps. Padre is null when the first query finds no row.
        var args = new { id, filtrar, deps };
        var padre = await db.QueryFirstOrDefaultAsync<object>(ProductosSdkSql.ProductoPadre, args);
        var variantes = (await db.QueryAsync<object>(ProductosSdkSql.ProductoVariantes, args)).ToList();
        return (padre, variantes);
    }

    public static async Task<IEnumerable<object>> FamiliaAsync(string cs, long id, int conjunto)
    {
        using var db = new SqlConnection(cs);
        // filtrar=0 and an empty deps list are sent so the statement gets the same parameter names
        // as the other overload.
        return await db.QueryAsync<object>(ProductosSdkSql.Familia(conjunto), new { id, filtrar = 0, deps = new List<int>() });
    }

    public static async Task<IEnumerable<object>> FamiliaAsync(string cs, long id, int filtrar, List<int> deps)
    {
        using var db = new SqlConnection(cs);
        // This overload always builds the statement with conjunto 0 and takes filtrar and deps
        // from the caller.
        return await db.QueryAsync<object>(ProductosSdkSql.Familia(0), new { id, filtrar, deps });
    }

    public static async Task<IEnumerable<object>> FamiliaDisponiblesAsync(string cs, long id, int filtrar, List<int> deps)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync<object>(ProductosSdkSql.FamiliaDisponibles, new { id, filtrar, deps });
    }
}
