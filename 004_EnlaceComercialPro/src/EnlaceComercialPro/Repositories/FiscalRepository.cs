/*
 * Looks up, registers and searches customers in SQL Server through Dapper, each method opening its
 * own connection from the company context. Lookup and search join the same three tables (business
 * entity, its main info, customer) and skip entities that have a deletion date. Registration
 * writes one row into each of those tables inside a single transaction.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Repositories
{
    public class FiscalRepository : IFiscalRepository
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read on every access, so each new connection uses whatever company the context holds at
        /// that moment.
        /// </summary>
        private string _connIBC => _companyContext.ConnectionString;

        public FiscalRepository(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        public Task<POS_Venta?> ObtenerVentaPorFolioAsync(int folioId, decimal total) => Task.FromResult<POS_Venta?>(null);

        public async Task<FiscalData?> ObtenerClientePorRFCAsync(string rfc)
        {
            using var db = new SqlConnection(_connIBC);
            var sql = @"SELECT TOP 1 m.OfficialNumber as RFC, b.OfficialName as Nombre, m.AddressFiscalZipCode as CodigoPostal,
            '' as RegimenFiscal, m.BusinessEntityEmail as Email, b.BusinessEntityID, c.CustomerID
            FROM orgBusinessEntityMainInfo m WITH(NOLOCK) JOIN orgBusinessEntity b WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
            JOIN orgCustomer c WITH(NOLOCK) ON b.BusinessEntityID = c.BusinessEntityID WHERE m.OfficialNumber = @rfc AND b.DeletedOn IS NULL";
            // Yields null when no row matches; if several entities share the RFC, TOP 1 without
            // ORDER BY returns an unspecified one.
            return await db.QueryFirstOrDefaultAsync<FiscalData>(sql, new { rfc });
        }

        public async Task<FiscalData> RegistrarClienteFiscalAsync(FiscalData model)
        {
            using var db = new SqlConnection(_connIBC);
            await db.OpenAsync();
            // The three inserts share this transaction, so a failure in any of them rolls back the
            // rows already written.
            using var tran = db.BeginTransaction();
            try
            {
                // SCOPE_IDENTITY returns the identity created by this insert, and it becomes the
                // foreign key for the next two inserts; Nombre fills both the official and
                // commercial name.
                int beId = await db.QuerySingleAsync<int>(@"INSERT INTO orgBusinessEntity (BusinessEntityTypeID, OfficialName, CommercialName, CreatedOn, CreatedBy, IsOwned, PublicoEnGeneral, AplicaIVA8)
                VALUES (1, @Nombre, @Nombre, GETDATE(), 0, 0, 0, 1); SELECT CAST(SCOPE_IDENTITY() as int);", new { model.Nombre }, tran);

                await db.ExecuteAsync("INSERT INTO orgBusinessEntityMainInfo (BusinessEntityID, OfficialNumber, AddressFiscalZipCode, BusinessEntityEmail) VALUES (@beId, @RFC, @CP, @Email)",
                    new { beId, model.RFC, CP = model.CodigoPostal, model.Email }, tran);

                int c = await db.QuerySingleAsync<int>(@"INSERT INTO orgCustomer (BusinessEntityID, OwnedBusinessEntityID, CustomerTypeID, CurrencyID, CreatedOn, CreatedBy)
                VALUES (@beId, 1, 1, 1, GETDATE(), 0); SELECT CAST(SCOPE_IDENTITY() as int);", new { beId }, tran);

                tran.Commit();
                // The IDs are set only after the commit succeeds, and the caller's own instance is
                // mutated and returned.
                model.BusinessEntityID = beId;
                model.CustomerID = c;
                return model;
            }
            catch { tran.Rollback(); throw; }
        }

        public async Task<IEnumerable<object>> BuscarClientesAsync(string query)
        {
            // Null or blank input returns an empty list without touching the database.
            if (string.IsNullOrWhiteSpace(query)) return new List<object>();
            using var db = new SqlConnection(_connIBC);
            var sql = @"SELECT TOP 20 c.CustomerID as id, b.OfficialName as nombre, m.OfficialNumber as rfc
            FROM orgCustomer c WITH(NOLOCK) JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
            JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON b.BusinessEntityID = m.BusinessEntityID
            WHERE (b.OfficialName LIKE @search OR m.OfficialNumber LIKE @search OR b.CommercialName LIKE @search) AND b.DeletedOn IS NULL ORDER BY b.OfficialName";
            // The text is wrapped in wildcards, so "ABC" becomes "%ABC%" and matches anywhere in
            // the official name, RFC or commercial name; any % or _ typed by the user also acts as
            // a wildcard. At most 20 rows come back, sorted by official name, as untyped rows with
            // id, nombre and rfc columns.
            return await db.QueryAsync<object>(sql, new { search = $"%{query}%" });
        }
    } // class FiscalRepository
} // namespace EnlaceComercialPro.Repositories
