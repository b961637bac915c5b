/*
 * ProductosSDKService, written from its caller (ProductosSDKController.ListaExistencias.cs): the paged list joins
 * ProductosConsultasDatos.ListarAsync (same filters, order and warehouse scope). The price history
 * reads ProductosSdkSql.HistorialPrecios, whose text is not in the source (compile-only, so it does
 * not run here). No import in the source records its batch, so an import batch to undo is never
 * found.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Services;

public static class ProductosSDKService
{
    public static async Task<List<object>> GetHistorialPreciosAsync(string cs, long id, int limit, int scopeId, List<int> almacenes)
    {
        using var db = new SqlConnection(cs);
        return (await db.QueryAsync<object>(ProductosSdkSql.HistorialPrecios, new { id, limit, filtrar = scopeId, deps = almacenes })).ToList();
    }

    public static Task<(List<object> Productos, int Total)> GetListaAsync(string cs, string? q, string? categoria, int? tipo,
        bool conStock, string? sortBy, string? sortDir, int offset, int size, int scopeId, List<int> almacenes)
        => ProductosConsultasDatos.ListarAsync(cs, q, categoria, tipo, conStock, sortBy, sortDir, offset, size, scopeId, almacenes);

    public static Task<(ResultadoDeshacer Resultado, int Revertidos, int Total)> DeshacerImportacionAsync(string cs, int idLote,
        string usuario, Func<string, bool> campoPermitido)
        => Task.FromResult((ResultadoDeshacer.NoEncontrado, 0, 0));
}
