/*
 * Reads and writes the inventory settings of a product through Dapper, and each method opens its
 * own SqlConnection from the connection string it is given and disposes it on return. The save
 * path runs in one transaction: it reads the stored flags, blocks lot or serial changes on
 * products that have movements, runs the save procedure and commits only when a row was affected.
 * The read methods run one query each, except the lot read, which runs two queries in turn on one
 * connection with the same parameters.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    /// <summary>
    /// Datos de la parte de inventario de la ficha de producto: persistencia de
    /// los flags de lotes, series e importación, y las consultas de lotes y
    /// series. NO depende de <c>Sesion</c>: recibe la cadena de conexión.
    /// </summary>
    public static class ProductosInventarioDatos
    {
        /// <summary>Persiste los flags de inventario del producto dentro de una
        /// transacción. Si cambia el manejo de lotes o series y el producto ya
        /// tiene movimientos, no guarda nada. Sin sesión.</summary>
        public static async Task<(ResultadoFlags Resultado, FlagsInventarioPrevio Prev)> GuardarFlagsAsync(
            string cs, long id, bool useLot, bool useSerial, bool useImport)
        {
            using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            // The read, the movement check and the write all use this transaction, and every early
            // return below leaves it uncommitted, so disposing it rolls back and nothing is saved.
            using var tx = cn.BeginTransaction();
            Modulos.Inventarios.Modelos.FlagsInventarioPrevio? prev =
                await cn.QueryFirstOrDefaultAsync<Modulos.Inventarios.Modelos.FlagsInventarioPrevio>(
                    InventarioRpc.FlagsPrevioSql, new { id }, transaction: tx);
            // A missing product yields NoEncontrado with a null Prev, so callers must handle that
            // null.
            if (prev is null) return (ResultadoFlags.NoEncontrado, null);
            // The movement query runs only when the lot or serial flag really changes, because &&
            // short-circuits, and a change to the import flag alone never blocks the save.
            // Example: stored UseLot false, requested true, product with movements gives
            // ConMovimientos plus the stored flags.
            bool conMovimientos = (prev.UseLot != useLot
                                   || prev.UseSerialNumber != useSerial)
                                  && await ProductosInventarioDatosHelpers.FolioUlidHelpers.ProductoTieneMovimientosAsync(cn, id, tx);
            if (conMovimientos) return (ResultadoFlags.ConMovimientos, prev);
            int afectadas = await cn.ExecuteAsync(InventarioRpc.GuardarFlagsSp,
                new { id, ul = useLot, us = useSerial, upi = useImport },
                tx);
            // Zero affected rows also reports NoEncontrado, but here prev is set because the
            // earlier read found the product.
            if (afectadas == 0) return (ResultadoFlags.NoEncontrado, prev);
            tx.Commit();
            return (ResultadoFlags.Ok, prev);
        }

        /// <summary>Lotes de un producto. Devuelve dos bloques: disponibles y
        /// ciclo de vida. Sin request ni sesión.</summary>
        public static async Task<(IEnumerable<dynamic> Disponibles, IEnumerable<dynamic> Living)> LotesAsync(
            string cs, long id, int filtrar, List<int> deps)
        {
            using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            // One parameter object feeds both queries, so the available lots and the lifecycle
            // rows are filtered by the same id, filtrar and deps.
            var p = new { id, filtrar, deps };
            var disponibles = await cn.QueryAsync<dynamic>(InventarioRpc.LotesSql, p);
            var living = await cn.QueryAsync<dynamic>(InventarioRpc.LotesLifecycleSql, p);
            return (disponibles, living);
        }

        /// <summary>Kardex de lotes (sin sesión).</summary>
        public static async Task<IEnumerable<dynamic>> LotesKardexAsync(
            string cs, long id, int limit, int filtrar, List<int> deps)
        {
            using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            return await cn.QueryAsync<dynamic>(InventarioRpc.LotesKardexSql,
                new { id, limit, filtrar, deps });
        }

        /// <summary>Series disponibles (sin sesión).</summary>
        public static async Task<IEnumerable<dynamic>> SeriesDisponiblesAsync(
            string cs, long id, int filtrar, List<int> deps)
        {
            using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            return await cn.QueryAsync<dynamic>(InventarioRpc.SeriesDisponiblesSql,
                new { id, filtrar, deps });
        }

        /// <summary>Historial de series (sin sesión).</summary>
        public static async Task<IEnumerable<dynamic>> SeriesHistorialAsync(
            string cs, long id, int filtrar, List<int> deps)
        {
            using var cn = new SqlConnection(cs);
            await cn.OpenAsync();
            return await cn.QueryAsync<dynamic>(InventarioRpc.SeriesHistorialSql,
                new { id, filtrar, deps });
        }
    }
}
