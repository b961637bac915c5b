/*
 * Stores each client's plant names in PlantaCliente and keeps quote headers and quote lines in
 * step when a plant is renamed. Every method opens its own SqlConnection from the current company
 * context's connection string, so calls share no state and need no set order. Renames match a
 * plant by its exact name text, deletes match by plant id and client, and the listing returns only
 * active rows.
 */
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    public class PlantaService : IPlantaService
    {
        private readonly ICompanyContext _companyContext;

        /// <summary>
        /// Read on every access, so each call connects to whatever company the context points at in
        /// that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;
        public PlantaService(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        /// <summary>
        /// New rows are always stored as active, so they appear in the listing at once.
        /// </summary>
        public async Task GuardarPlantaAsync(int clienteId, string nombreNormalizado)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                string sql = @"INSERT INTO PlantaCliente (ClienteId, NombrePlanta, Activo) 
                               VALUES (@IdCliente, @NombrePlanta, 1)";
                await conn.ExecuteAsync(sql, new { IdCliente = clienteId, NombrePlanta = nombreNormalizado });
            }
        }

        public async Task<int> EditarPlantaAsync(int clienteId, string nombreAntiguo, string nombreNuevoNormalizado)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                // The connection must be open before BeginTransaction. All three updates share
                // this transaction, so the rename is applied everywhere or nowhere.
                await conn.OpenAsync();
                using (var trans = conn.BeginTransaction())
                {
                    try
                    {
                        // 1. Actualizar en el Maestro
                        string updatePlanta = @"UPDATE PlantaCliente SET NombrePlanta = @nNuevo 
                                                WHERE ClienteId = @clienteId AND NombrePlanta = @nombreAntiguo";

                        var nuevo = nombreNuevoNormalizado;

                        int afectados = await conn.ExecuteAsync(updatePlanta,
                            new { clienteId, nombreAntiguo, nNuevo = nuevo }, transaction: trans);

                        // Zero means this client has no plant with that exact old name. Quotes are
                        // then left untouched rather than renamed to a name that has no master
                        // row.
                        if (afectados == 0)
                        {
                            trans.Rollback();
                            return 0; // No se encontró la planta antigua
                        }

                        // 2. "Barrido" Global en Cotizaciones
                        string updateCotiz = @"UPDATE CotizacionEncabezado SET NombrePlanta = @nNuevo
                                               WHERE ClienteId = @clienteId AND NombrePlanta = @nombreAntiguo";

                        await conn.ExecuteAsync(updateCotiz,
                            new { clienteId, nombreAntiguo, nNuevo = nuevo }, transaction: trans);

                        // 3. "Barrido" Global en Partidas
                        string updatePart = @"UPDATE CotizacionPartidas SET NombrePlanta = @nNuevo
                                              WHERE ClienteId = @clienteId AND NombrePlanta = @nombreAntiguo";

                        await conn.ExecuteAsync(updatePart,
                            new { clienteId, nombreAntiguo, nNuevo = nuevo }, transaction: trans);

                        trans.Commit();
                        // Only the master row count is returned. For example, renaming one plant
                        // returns 1 even if ten quote lines also changed.
                        return afectados;
                    }
                    catch (Exception)
                    {
                        // Undoes any updates already run, then rethrows so the caller sees the
                        // original error.
                        trans.Rollback();
                        throw;
                    }
                }
            }
        }

        public async Task<int> EliminarPlantaAsync(int clienteId, int idPlanta)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                // Solo borramos el registro maestro, respetando el historial de cotizaciones
                string sql = "DELETE FROM PlantaCliente WHERE IdPlantaCliente = @idPlanta AND ClienteId = @clienteId";
                // Returns 0 when the id belongs to another client or no longer exists.
                return await conn.ExecuteAsync(sql, new { idPlanta, clienteId });
            }
        }
        public async Task<IEnumerable<PlantaCliente>> ObtenerPlantasClienteAsync(int clienteId)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                // Inactive plants are excluded, and the results are sorted by name.
                string sql = "SELECT * FROM PlantaCliente WHERE ClienteId = @clienteId AND Activo = 1 ORDER BY NombrePlanta";
                return await conn.QueryAsync<PlantaCliente>(sql, new { clienteId });
            }
        }
    }
}
