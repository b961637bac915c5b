/*
 * Lists active branches and builds a combined-photo article from a branch's base article.
 * UpsertArticuloFotoCombinadaAsync first calls QuitarFuentesManualesArticuloFotoCombinadaAsync,
 * which commits on its own connection. It then opens a second connection and transaction. There it
 * checks the sources, resolves the base article, clears the old derived rows, inserts the new
 * article under a folio, and writes the audit and movement entries before committing. Both
 * transactional methods roll back and rethrow on any exception.
 */
using System;
using System.Collections.Generic;
using System.Data; 
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models; 
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        public async Task<List<POS_Sucursal>> ObtenerSucursalesAsync()
        {
            using var conn = new SqlConnection(_connIBC);
            // The SucursalId AS Id alias lets Dapper fill POS_Sucursal's Id. Only rows with
            // Activo=1 come back, sorted by Nombre.
            var q = "SELECT SucursalId AS Id, Nombre, Codigo FROM POS_Sucursal WHERE Activo=1 ORDER BY Nombre";
            return (await conn.QueryAsync<POS_Sucursal>(q)).ToList();
        }

        public async Task<int> UpsertArticuloFotoCombinadaAsync(int sucursalId, string usuario)
        {
            // This step commits in its own transaction before the main one opens. Its deletions
            // stay even if a later step here rolls back.
            await QuitarFuentesManualesArticuloFotoCombinadaAsync(); 
            using var conn = new SqlConnection(_connIBC);
            await conn.OpenAsync();
            using var tran = conn.BeginTransaction();
            try
            {
                // Only a negative count counts as an unavailable source. A source with zero rows
                // still passes.
                if (await ContarFilasFuenteAsync(conn, tran, "dbo.InformacionItems_Galleria", TimeoutFuenteSegundos) < 0)
                    throw new InventarioNegocioException("Fuente no disponible: dbo.InformacionItems_Galleria.");

                var baseItemIdRaw = await conn.QueryFirstOrDefaultAsync<int?>(BdEstructuraConsultas.SqlFuenteFotoCombinadaBase, new { sucursalId }, transaction: tran);
                // A null or non-positive id stops the build before anything is written.
                if (!baseItemIdRaw.HasValue || baseItemIdRaw.Value <= 0)
                    throw new InventarioNegocioException("No hay artículo base.");
                int baseItemId = baseItemIdRaw.Value;

                var ultimoImpresoRaw = await conn.ExecuteScalarAsync<string?>(BdEstructuraConsultas.SqlUltimoItemImpresoFotoCombinada, new { depotId = baseItemId }, transaction: tran);
                // With no last printed item, the base id becomes the output code. A base id of 42
                // gives "42".
                string codigoSalida = ultimoImpresoRaw ?? baseItemId.ToString();

                if (await ContarFilasFuenteAsync(conn, tran, ObtenerFuenteArticuloBase(baseItemId), TimeoutFuenteSegundos) < 0)
                    throw new InventarioNegocioException("Fuente del artículo base no disponible.");

                await PrepararTablasFotoCombinadaAsync(conn, tran);
                // Derived rows are removed before the insert, so repeating the call for the same
                // base replaces the article rather than adding a second one.
                await conn.ExecuteAsync(BdPermisosRepo.SqlDeleteVistaSoporteDerivados, null, transaction: tran);
                await conn.ExecuteAsync(BdEstructuraConsultas.SqlDeleteArticuloFotoCombinada, new { DepotID = baseItemId }, transaction: tran);

                var (prefijo, folio) = await ObtenerPrefijoFolioAsync(conn, IdModuloInventarios, IdTipoFolioFotoCombinada, baseItemId, tran);
                var nuevoArticuloId = await conn.QuerySingleAsync<int>(BdEstructuraConsultas.SqlInsertArticuloFotoCombinada, new { DepotID = baseItemId, Folio = folio, Prefix = prefijo }, transaction: tran);
                // Prefix "FC" with folio "0012" gives "FC-0012". A blank or whitespace prefix
                // leaves just "0012".
                string folioCompleto = string.IsNullOrWhiteSpace(prefijo) ? folio : string.Concat(prefijo, "-", folio);

                await RegistrarBitacoraAsync(
                    conn, tran, usuario,
                    "INVENTARIOS",
                    $"Merge FotoCombinada {codigoSalida} detallando {nuevoArticuloId} + {folioCompleto}");

                // The new article id is passed twice, along with the base id and the full folio.
                await RegistrarMovimientoAsync(
                    conn, tran, "ARTICULO_FOTO_COMBINADA", usuario,
                    baseItemId, nuevoArticuloId, nuevoArticuloId, folioCompleto,
                    null, null, null,
                    $"Foto combinada de {codigoSalida}");

                tran.Commit();
                return nuevoArticuloId;
            }
            catch { tran.Rollback(); throw; }
        }

        private async Task QuitarFuentesManualesArticuloFotoCombinadaAsync()
        {
            using var conn = new SqlConnection(_connIBC); 
            await conn.OpenAsync();
            using var tran = conn.BeginTransaction();
            try
            {
                if (await ContarFilasFuenteAsync(conn, tran, "dbo.InformacionItems_Galleria", TimeoutFuenteSegundos) < 0)
                    throw new InventarioNegocioException("Fuente no disponible: dbo.InformacionItems_Galleria.");

                await EliminarFuentesManualesAsync(conn, tran);

                tran.Commit();
            }
            catch { tran.Rollback(); throw; }
        }

        /// <summary>
        /// Runs four structure steps in a fixed order on the caller's transaction. The final step
        /// runs only when the existence check returned 1.
        /// </summary>
        private static async Task AsegurarEstructuraFotoCombinadaAsync(SqlConnection db, IDbTransaction tran)
        {
            // The check runs before the four steps, so the final step depends on the state before
            // those steps ran.
            var existe = await db.ExecuteScalarAsync<int>(BdEstructuraConsultas.SqlAsegurarFotoCombinadaExiste, null, tran);

            await db.ExecuteAsync(BdEstructuraConsultas.SqlAsegurarFotoCombinadaPaso1, null, tran);
            await db.ExecuteAsync(BdEstructuraConsultas.SqlAsegurarFotoCombinadaPaso2, null, tran);
            await db.ExecuteAsync(BdEstructuraConsultas.SqlAsegurarFotoCombinadaPaso3, null, tran);
            await db.ExecuteAsync(BdEstructuraConsultas.SqlAsegurarFotoCombinadaPaso4, null, tran);

            if (existe == 1)
                await db.ExecuteAsync(BdEstructuraConsultas.SqlAsegurarFotoCombinadaFinal, null, tran);
        }
    }
}
