/*
 * Reads inventory data from SQL Server through Dapper, opening a new connection on the same
 * connection string for each call. A null warehouse collection means no filter, while an empty one
 * returns an empty result without querying. When a filter applies, the SQL receives a 1/0 flag
 * plus the id list. EnsureIndicesRendimientoJalnetraAsync adds a persisted computed column and an
 * index on it, and records each connection string it has already handled.
 */
using System.Runtime.CompilerServices;
using System.Text.Json;
using Dapper;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace SynoBex.Modulos.Inventarios.Datos;

public partial class InventoryRepository : IInventoryRepository
{
    /// <summary>Crea los índices de rendimiento una sola vez por cadena de conexión.</summary>
    public async Task EnsureIndicesRendimientoJalnetraAsync()
    {
        // The cache is keyed by connection string, so every distinct database is set up once per
        // cache lifetime.
        if (_articuloIndicesJalnetraCreados.ContainsKey(_connIBC))
            return;

        using var conn = new SqlConnection(_connIBC);
        await conn.OpenAsync();

        // The IF NOT EXISTS checks skip columns and indexes already present, so a later run
        // changes nothing. The column must exist before the index below can reference it.
        await conn.ExecuteAsync(
            """
            IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID(N'[dbo].[bwgart]') AND name = N'invBrwVigentePv_DrameTra')
            ALTER TABLE [dbo].[bwgart] ADD [invBrwVigentePv_DrameTra] AS (CASE WHEN [bwgart].[bwgpsd] IN (0, 5) THEN 0 ELSE 1 END) PERSISTED;
            """);
        await conn.ExecuteAsync(
            """
            IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_BWGART_invBrwVigenteOrden_DrameTra' AND object_id = OBJECT_ID(N'[dbo].[bwgart]'))
            CREATE NONCLUSTERED INDEX [IX_BWGART_invBrwVigenteOrden_DrameTra] ON [dbo].[bwgart] ([invBrwVigentePv_DrameTra], [bwgsrt]);
            """);

        // This is marked only after both statements succeed, so an exception leaves it unmarked
        // and the next call retries.
        _articuloIndicesJalnetraCreados[_connIBC] = true;
    }

    public async Task<IEnumerable<DetalleDocumentoRow>> GetDetalleByDocumentoAsync(int documentId)
    {
        using var conn = new SqlConnection(_connIBC);
        return await conn.QueryAsync<DetalleDocumentoRow>(Sql.DetalleByDocumento, new { documentId });
    }

    public async Task<IEnumerable<HistorialInventarioRow>> GetHistorialInventarioAsync(IReadOnlyCollection<int>? depots)
    {
        bool tieneFiltro = depots is not null;
        // The list is never null, so the deps parameter is always bound, even when filtrar is 0
        // and the SQL ignores it.
        var ids = depots?.ToList() ?? new List<int>();

        // Filtro explícito a lista vacía: no consultar.
        if (tieneFiltro && ids.Count == 0)
            return Array.Empty<HistorialInventarioRow>();

        using var conn = new SqlConnection(_connIBC);
        return await conn.QueryAsync<HistorialInventarioRow>(
            Sql.HistorialInventario,
            new { max = MaxFilasConsulta, filtrar = tieneFiltro ? 1 : 0, deps = ids });
    }

    public async Task<IEnumerable<ConteoActivoRow>> GetConteosActivosAsync(int sucursalId)
    {
        using var conn = new SqlConnection(_connIBC);

        // The three queries run in a chain on one connection, and any null result stops it with an
        // empty list.
        var conteoId = await conn.QueryFirstOrDefaultAsync<int?>(
            Sql.ObtenerConteoActivo,
            new { sucursalId });

        if (conteoId == null) return [];

        // The id from the first query is passed as DepotID, and the resulting document id drives
        // the final query.
        var maxConteo = await conn.QueryFirstOrDefaultAsync<int?>(
            Sql.ObtenerUltimoConteoAco,
            new { DepotID = conteoId.Value });

        // A missing or non-positive document id yields an empty result rather than a query.
        if (maxConteo == null || maxConteo <= 0) return [];

        return await conn.QueryAsync<ConteoActivoRow>(
            Sql.ObtenerConteosActivos,
            new { documentId = maxConteo.Value });
    }

    public async Task<IEnumerable<InventarioGlobalItem>> GetInventarioGlobalAllAsync(IReadOnlyCollection<int>? depots)
    {
        if (depots is not null && depots.Count == 0)
            return Array.Empty<InventarioGlobalItem>();

        var ids = depots?.ToList() ?? [];
        using var conn = new SqlConnection(_connIBC);
        return await conn.QueryAsync<InventarioGlobalItem>(
            Sql.InventarioGlobalFetchAll,
            new { max = MaxFilasInventarioGlobal, filtrar = depots is not null ? 1 : 0, deps = ids });
    }

    public async Task<(List<InventarioGlobalItem> roots, int totalRoots)> GetInventarioGlobalRootsAsync(
        int page,
        int size,
        IReadOnlyCollection<int>? depots,
        string? search)
    {
        // The page is at least 1 and the size is within 1..MaxFilasConsulta. For example, page 3
        // with size 20 gives off = 40.
        page = Math.Max(1, page);
        size = Math.Clamp(size, 1, MaxFilasConsulta);
        if (depots is not null && depots.Count == 0)
            return ([], 0);

        var ids = depots?.ToList() ?? [];
        // For example, a search of "  ab  " trims to "ab" and becomes the pattern "%ab%". It is
        // cut to MaxCaracteresParametroBusqueda before EscaparLike runs, and a blank search gives
        // a null pattern.
        var rawTrim = string.IsNullOrWhiteSpace(search) ? null : search.Trim();
        if (rawTrim is not null && rawTrim.Length > MaxCaracteresParametroBusqueda)
            rawTrim = rawTrim[..MaxCaracteresParametroBusqueda];
        var pattern = rawTrim is null
            ? null
            : "%" + EscaparLike(rawTrim) + "%";

        using var conn = new SqlConnection(_connIBC);

        var total = await conn.ExecuteScalarAsync<int>(
            Sql.InventarioGlobalPaginadoCount,
            new { like = pattern, filtrar = depots is not null ? 1 : 0, deps = ids });

        var rows = await conn.QueryAsync<InventarioGlobalItem>(
            Sql.InventarioGlobalPaginadoRows,
            new
            {
                like = pattern,
                off = (page - 1) * size,
                size,
                filtrar = depots is not null ? 1 : 0,
                deps = ids,
            });

        // The rows are materialized because the tuple promises a List.
        return (rows.ToList(), total);
    }

    public async Task<IEnumerable<MovimientoAlmacenRow>> GetMovimientosAlmacenAsync(IReadOnlyCollection<int>? depots)
    {
        bool tieneFiltro = depots is not null;
        var ids = depots?.ToList() ?? new List<int>();
        if (tieneFiltro && ids.Count == 0)
            return Array.Empty<MovimientoAlmacenRow>();

        using var conn = new SqlConnection(_connIBC);
        return await conn.QueryAsync<MovimientoAlmacenRow>(
            Sql.MovimientosAlmacenJalnetra,
            new { max = MaxFilasMovimientos, dias = DiasMovimientos, filtrar = tieneFiltro ? 1 : 0, deps = ids });
    }
}
