/*
 * Serves read-only JSON endpoints for accounting rules (pólizas), their line items and a
 * chart-of-accounts lookup. Each request opens its own SqlConnection from the company context's
 * connection string, so the database queried follows the company resolved for that request. Dapper
 * maps rows to dynamic objects that are returned unchanged.
 */
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;


namespace EnlaceComercialPro.Controllers
{
    [Route("api/accounting-rules")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class AccountingConfigController : ControllerBase
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read on every access rather than stored, so each query uses whatever connection string
        /// the company context holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public AccountingConfigController(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        // --- 1. OBTENER LISTA DE REGLAS (POLIZAS) ---
        [HttpGet]
        public async Task<IActionResult> GetList()
        {
            // Disposed when the method ends; Dapper opens the closed connection itself for the
            // query.
            using var db = new SqlConnection(_connectionString);
            // Only rows with Deleted = 0 are listed; NOLOCK lets the read see uncommitted rows
            // instead of waiting on locks.
            string sql = @"
                SELECT 
                    PolizaDefinitionID,
                    OwnedBusinessentityID,
                    TipoPoliza,
                    NombrePoliza,
                    Concepto,
                    Condicion,
                    Deleted,
                    EMPRESA
                FROM vwLBSAccountingPolizaDefList WITH(NOLOCK)
                WHERE Deleted = 0
                ORDER BY NombrePoliza ASC";

            var list = await db.QueryAsync(sql);
            return Ok(list);
        }

        /// <summary>
        /// A non-numeric id fails binding before the method runs, while an unknown id yields 200
        /// with an empty array.
        /// </summary>
        [HttpGet("{id}/items")]
        public async Task<IActionResult> GetItems(long id)
        {
            using var db = new SqlConnection(_connectionString);

            string sql = @"
                SELECT 
                    PolizaDefinitionItemID,
                    PolizaDefinitionID,
                    TipoMovimientoID,
                    NombrePartida,
                    Concepto,
                    Cuenta,
                    Porcentaje,
                    FuenteImporteID,
                    Referencia,
                    CostCenterID
                FROM accPolizaDefinitionItem
                WHERE PolizaDefinitionID = @id
                ORDER BY TipoMovimientoID, NombrePartida"; // Ordenado para separar cargo/abono

            var items = await db.QueryAsync(sql, new { id });
            return Ok(items);
        }

        [HttpGet("accounts/search")]
        public async Task<IActionResult> SearchAccounts([FromQuery] string q)
        {
            // A null or blank query returns an empty list without touching the database.
            if (string.IsNullOrWhiteSpace(q)) return Ok(new List<object>());

            using var db = new SqlConnection(_connectionString);

            string sql = @"
                SELECT TOP 10 
                    AccountNumber as Cuenta, 
                    AccountName as Nombre 
                FROM vwAccAccountingCatalog WITH(NOLOCK)
                WHERE AccountName LIKE @Query OR AccountNumber LIKE @Query
                ORDER BY AccountNumber ASC";
            // Wrapping q in % gives a substring match on name or number, so "110" matches
            // "1100-01", and any % or _ typed by the user also act as wildcards.
            var results = await db.QueryAsync(sql, new { Query = $"%{q}%" });
            return Ok(results);
        }
    }
}
