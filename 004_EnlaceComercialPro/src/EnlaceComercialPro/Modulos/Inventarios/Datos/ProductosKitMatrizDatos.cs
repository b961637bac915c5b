/*
 * Provides the data access for the kit-or-matrix product dialog as static methods, each opening
 * its own SqlConnection from the connection string cs and running Dapper calls whose SQL text
 * comes from sql.dltz. Only GuardarKitAsync uses a transaction. It checks the parent product,
 * validates the component list, captures the current kit summary, deletes the existing rows and
 * inserts the new ones, committing only after every step succeeds. The other methods are single
 * reads or writes, except VariantesAsync, which runs two reads on one connection. No state is kept
 * between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;
using sql = nsj;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Datos del modal "Kit o Matriz": consultas y guardado con Dapper sobre SQL Server.
/// </summary>
public static class ProductosKitMatrizDatos
{
    /// <summary>Tipo de producto «paquete».</summary>
    public const long TipoProductoPaquete = 3;

    /// <summary>Componentes del kit del producto (estado de partida del modal); vacío si no aplica.</summary>
    public static async Task<IEnumerable<object>> KitAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        // Dapper buffers QueryAsync results by default, so the rows stay usable after the using
        // disposes the connection.
        return await db.QueryAsync(sql.dltz(24107), new { id });
    }

    /// <summary>
    /// ¿Es un producto tipo kit? Verdadero si la consulta devuelve un valor mayor que cero.
    /// </summary>
    public static async Task<bool> EsKitAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        // A null scalar comes back as 0 for int, so a missing product reads as not a kit.
        var flag = await db.ExecuteScalarAsync<int>(sql.dltz(24097), new { id });
        return flag > 0;
    }

    /// <summary>
    /// Guarda la lista del kit en una sola transacción: valida el producto padre y, con
    /// <paramref name="hay"/>, la lista de componentes; barre las filas actuales e inserta la
    /// lista nueva. El resumen previo se captura <b>antes</b> del barrido.
    /// </summary>
    public static async Task<KitGuardado> GuardarKitAsync(
        string cs, long id, bool hay, IReadOnlyList<ComponenteKitValores>? componentes, string? errorLista)
    {
        var r = new KitGuardado();
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        using var tx = await db.BeginTransactionAsync();
        // Any exception in this block rolls back and rethrows the original exception; a failure
        // during that rollback is swallowed so it cannot hide the first error.
        try
        {
            var padre = await db.QueryFirstOrDefaultAsync<KitPadreRow>(sql.dltz(24098), new { id }, transaction: tx);
            // A DeletedOn later than 1900-01-01 marks the parent as deleted. A null DeletedOn, or
            // a date on or before that one, counts as live. For example, 1900-01-01 still passes
            // this check.
            if (padre is null || (padre.DeletedOn is not null && padre.DeletedOn > new DateTime(1900, 1, 1)))
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoKit.NoEncontrado;
                return r;
            }
            r.ProductKey = padre.ProductKey;
            // A null ProductTypeID is treated as 0, so it fails the TipoProductoPaquete check just
            // like any other type.
            if (hay && (padre.ProductTypeID ?? 0) != TipoProductoPaquete)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoKit.NoEsPaquete;
                return r;
            }
            if (hay)
            {
                // Lista vacía o con error, o algún ID inexistente → error.
                if (errorLista is not null || componentes is null || componentes.Count == 0)
                {
                    r.Resultado = ResultadoKit.ErrorLista;
                    return r;
                }
                // Drops IDs of zero or less and duplicates before the existence count. For
                // example, [5, 5, 7, 0] becomes [5, 7], so existen must be exactly 2.
                var comps = componentes.Select(c => c.ComponentProductID).Where(x => x > 0).Distinct().ToList();
                var existen = await db.ExecuteScalarAsync<int>(sql.dltz(24099), new { cids = comps }, transaction: tx);
                if (existen != comps.Count)
                {
                    r.Resultado = ResultadoKit.ComponentesInvalidos;
                    return r;
                }
                await db.ExecuteAsync(sql.dltz(24100), transaction: tx);
                // Componentes que forman un ciclo con el propio producto → error.
                if (await db.ExecuteScalarAsync<int>(sql.dltz(24101), new { cids = comps, id }, transaction: tx) > 0)
                {
                    r.Resultado = ResultadoKit.Ciclo;
                    return r;
                }
            }
            // El resumen previo se captura antes del barrido.
            r.Antes = string.Join(sql.dltz(11886), await db.QueryAsync<string>(sql.dltz(24102), new { id }, transaction: tx));
            await db.ExecuteAsync(sql.dltz(24103), new { id }, transaction: tx);
            // When hay is false, no list checks run and the product type is not checked. The
            // delete above then leaves the product with no components before the commit.
            if (hay)
            {
                // Unlike comps, this list keeps IDs of zero or less. Any component without a
                // fetched row fails the lookup in the loop.
                var csIds = componentes!.Select(c => c.ComponentProductID).Distinct().ToList();
                var csComps = await db.QueryAsync<ComponenteKitBd>(sql.dltz(24104), new { cids = csIds }, transaction: tx);
                var csPorId = csComps.ToDictionary(p => p.ProductID);
                foreach (var c in componentes!)
                {
                    // A failed lookup rolls back, which also undoes the earlier delete. Nuevos is
                    // cleared so the caller sees no partial insert list.
                    if (!csPorId.TryGetValue(c.ComponentProductID, out var bd))
                    {
                        await tx.RollbackAsync();
                        r.Resultado = ResultadoKit.ComponentesInvalidos; r.Nuevos.Clear(); return r;
                    }
                    // decimal.Round with no mode uses banker's rounding to six places. For
                    // example, 3 × 0.1234567 = 0.3703701 becomes 0.370370.
                    var csSub = decimal.Round(c.Quantity * c.UnitPrice, 6);
                    var csNom = bd.ProductName ?? "";
                    var csLit = bd.ProductKey ?? "";
                    var csUn = bd.Unit ?? "";
                    // Name, key and unit are cut to their first 255, 20 and 20 characters, and a
                    // null value is stored as an empty string.
                    await db.ExecuteAsync(sql.dltz(24105),
                        new { id, cid = c.ComponentProductID, qty = c.Quantity,
                              desc = csNom.Length > 255 ? csNom[..255] : csNom,
                              up = c.UnitPrice, tot = csSub, pk = csLit.Length > 20 ? csLit[..20] : csLit,
                              unit = csUn.Length > 20 ? csUn[..20] : csUn }, transaction: tx);
                    // Nuevos records the truncated key and quantity in input order, one entry per
                    // list item, duplicates included.
                    r.Nuevos.Add((csLit, c.Quantity));
                }
            }
            // The commit is reached only after the parent check, the list checks, the delete and
            // every insert have succeeded.
            await tx.CommitAsync();
            r.Resultado = ResultadoKit.Ok;
            return r;
        }
        catch { try { await tx.RollbackAsync(); } catch { /* ignorado: se relanza la excepción original */ } throw; }
    }

    /// <summary>
    /// Busca productos candidatos a componente; con <paramref name="exclude"/> mayor que cero
    /// agrega el filtro de exclusión.
    /// </summary>
    public static async Task<IEnumerable<object>> BuscarComponentesAsync(
        string cs, string q, string qExacta, long? exclude)
    {
        using var db = new SqlConnection(cs);
        // The pattern is false for null and for values of zero or less, so no exclusion fragment
        // is inserted between the two query parts. ex is still sent, as 0 when exclude is null.
        string sqlExclude = exclude is > 0 ? sql.dltz(24092) : "";
        return await db.QueryAsync(
            sql.dltz(24093) + sqlExclude + sql.dltz(24094),
            new { q, qExacta, ex = exclude ?? 0 });
    }

    /// <summary>Listas de catálogo del modal de matriz.</summary>
    public static async Task<IEnumerable<object>> CatalogosMatrizAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryAsync(sql.dltz(24095));
    }

    /// <summary>
    /// Estado de partida del modal en matriz. <c>null</c> si la consulta no devuelve fila.
    /// </summary>
    public static async Task<MatrizPrevia?> MatrizPreviaAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        return await db.QueryFirstOrDefaultAsync<MatrizPrevia>(sql.dltz(24108), new { id });
    }

    /// <summary>Cuántas variantes vivas tiene una matriz.</summary>
    public static async Task<int> VariantesVivasAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        return await db.ExecuteScalarAsync<int>(sql.dltz(24112), new { id });
    }

    /// <summary>
    /// Cuántos de los criterios indicados existen.
    /// </summary>
    public static async Task<int> CriteriosExistentesAsync(string cs, long[] crit)
    {
        using var db = new SqlConnection(cs);
        // Dapper expands the crit array into a list parameter. The result is a count that the
        // caller can compare with crit.Length.
        return await db.ExecuteScalarAsync<int>(sql.dltz(24096), new { crit });
    }

    /// <summary>Tipo de producto.</summary>
    public static async Task<long> TipoProductoAsync(string cs, long id)
    {
        using var db = new SqlConnection(cs);
        // A null scalar becomes 0, which no real product type is guaranteed to match.
        return await db.ExecuteScalarAsync<long>(sql.dltz(24109), new { id });
    }

    /// <summary>
    /// Guarda la configuración de matriz del producto (marca y criterios); devuelve las filas afectadas.
    /// </summary>
    public static async Task<int> GuardarMatrizAsync(string cs, long id, bool esMatriz, long criterio1, long criterio2)
    {
        using var db = new SqlConnection(cs);
        return await db.ExecuteAsync(sql.dltz(24106),
            new { id, im = esMatriz, c1 = criterio1, c2 = criterio2 });
    }

    /// <summary>Producto padre y sus variantes, según <paramref name="filtrar"/> y <paramref name="deps"/>.</summary>
    public static async Task<(object? Padre, IEnumerable<object> Variantes)> VariantesAsync(
        string cs, long id, int filtrar, List<int> deps)
    {
        using var db = new SqlConnection(cs);
        // Both reads share one unopened connection, so Dapper opens and closes it around each
        // query. Padre is null when no row is found, while variantes may still return rows.
        var padre = await db.QueryFirstOrDefaultAsync(sql.dltz(24110), new { id });
        var variantes = await db.QueryAsync(sql.dltz(24111),
            new { id, filtrar, deps });
        return (padre, variantes);
    }
}
