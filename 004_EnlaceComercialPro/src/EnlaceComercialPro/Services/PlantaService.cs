using Dapper;
using EnlaceComercialPro.Models;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    public class PlantaService : IPlantaService
    {
        private readonly ICompanyContext _companyContext;

        // El connection string de negocio por empresa (ICompanyContext) es la fuente de
        // verdad de PlantaService.
        private string _connectionString => _companyContext.ConnectionString;

        public PlantaService(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        /// <summary>
        /// IdPlanta carries the client id; ObtenerPlantasClienteAsync maps IdClienteLorlerel back
        /// into it the same way.
        /// </summary>
        public async Task GuardarPlantaAsync(PlantaCliente nuevaPlanta)
        {
            using var db = new SqlConnection(_connectionString);
            string sql = "INSERT INTO ECP_CatPlantas (IdClienteLorlerel, NombrePlanta) VALUES (@IdCliente, @NombrePlanta)";
            // FORCE UPPERCASE directo en la Base de Datos
            await db.ExecuteAsync(sql, new { IdCliente = nuevaPlanta.IdPlanta, NombrePlanta = nuevaPlanta.NombrePlanta.ToUpper() });
        }

        /// <summary>
        /// This renames a plant in the catalogue, receipt headers and invoice details in one
        /// transaction, so all three change or none do. The old name must match the stored text; if
        /// nothing matches, no row changes and no error is raised.
        /// </summary>
        public async Task EditarPlantaAsync(int clienteId, string nombreAntiguo, string nombreNuevo)
        {
            using var db = new SqlConnection(_connectionString);
            // BeginTransaction needs an open connection.
            await db.OpenAsync();
            using var t = db.BeginTransaction();
            try
            {
                string nNuevo = nombreNuevo.ToUpper(); // FORCE UPPERCASE

                // 1. Actualizar Catálogo
                string sqlCat = "UPDATE ECP_CatPlantas SET NombrePlanta = @nNuevo WHERE IdClienteLorlerel = @clienteId AND NombrePlanta = @nombreAntiguo";
                // Each command gets t, because SqlClient rejects commands on a connection with a
                // pending transaction unless they carry it.
                await db.ExecuteAsync(sqlCat, new { clienteId, nombreAntiguo, nNuevo }, t);

                // 2. Actualizar Maestro de Recibos para mostrar el nombre correcto en las tablas
                string sqlMaster = "UPDATE ECP_ContraRecibos SET Planta = @nNuevo WHERE BusinessEntityID = @clienteId AND Planta = @nombreAntiguo";
                await db.ExecuteAsync(sqlMaster, new { clienteId, nombreAntiguo, nNuevo }, t);

                // 3. Actualizar Historial de Facturas (Snapshot de texto)
                string sqlDet = @"
                    UPDATE d SET d.Planta = @nNuevo 
                    FROM ECP_DetalleFacturas d 
                    INNER JOIN ECP_ContraRecibos m ON d.IdContraRecibo = m.IdContraRecibo
                    WHERE m.BusinessEntityID = @clienteId AND d.Planta = @nombreAntiguo";
                // Only details under this client's receipts are touched.
                await db.ExecuteAsync(sqlDet, new { clienteId, nombreAntiguo, nNuevo }, t);

                t.Commit(); // Sello de seguridad
            }
            catch (Exception)
            {
                t.Rollback(); // Deshacer si algo falla
                throw;
            }
        }

        /// <summary>
        /// This removes only the catalogue row; receipts and invoice details keep the name as text.
        /// </summary>
        public async Task EliminarPlantaAsync(int clienteId, string nombrePlanta)
        {
            using var db = new SqlConnection(_connectionString);
            string sql = "DELETE FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId AND NombrePlanta = @nombrePlanta";
            await db.ExecuteAsync(sql, new { clienteId, nombrePlanta });
        }

        public async Task<IEnumerable<PlantaCliente>> ObtenerPlantasClienteAsync(int clienteId)
        {
            using var db = new SqlConnection(_connectionString);
            string sql = "SELECT IdClienteLorlerel AS IdPlanta, NombrePlanta FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId ORDER BY NombrePlanta";
            return await db.QueryAsync<PlantaCliente>(sql, new { clienteId });
        }
    }
}
