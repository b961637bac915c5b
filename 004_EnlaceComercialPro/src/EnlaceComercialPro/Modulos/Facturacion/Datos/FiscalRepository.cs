/*
 * Dapper repository behind IFiscalRepository that opens a new SqlConnection on every call. When a
 * company key is given, it picks that company's connection string through ICompanyContext. It
 * finds a sale from the current month by folio and exact total and attaches its detail lines. It
 * also looks up a customer's fiscal data by RFC, registers a new customer across three tables in
 * one transaction, and reads the stored XML and all-files paths for a document. The injected
 * company context is the only shared state, and the methods can be called in any order.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using System.Data;
using System.Linq; // ✅ necesario para ToList() en detalles

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    public class FiscalRepository : IFiscalRepository
    {
        /// <summary>
        /// Supplies every connection string. A null, empty or whitespace company key falls back to
        /// the default string, and any other key is resolved for that company.
        /// </summary>
        private readonly ICompanyContext _ctx;

        // Conexión principal
        private string _connZALSAZO => _ctx.ConnectionString;

        // Conexión dinámica según empresa
        private string GetConnFor(string? emp)
            => string.IsNullOrWhiteSpace(emp)
                 ? _ctx.ConnectionString
                 : _ctx.GetConnectionStringFor(emp);

        public FiscalRepository(IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext companyContext)
        {
            _ctx = companyContext;
        }

        // --------------------------------------------------------
        // 1. BUSCAR VENTA A TIMBRAR
        // --------------------------------------------------------
        public async Task<POS_Venta?> ObtenerVentaPorFolioAsync(int folioId, decimal total, string? emp = null)
        {
            using var con = new SqlConnection(GetConnFor(emp));
            
            // The search window is the current calendar month in local server time. On 15 March it
            // runs from 1 March inclusive to 1 April exclusive, and AddMonths rolls December over
            // into January of the next year.
            var now = DateTime.Now;
            var firstDay = new DateTime(now.Year, now.Month, 1);
            var lastDay = firstDay.AddMonths(1); // exclusive

            // ManagementId is compared as text, so the folio is sent as its decimal string, for
            // example 1234 becomes "1234".
            var folio = folioId.ToString();

            // Every filter must hold, including an exact match on Total. The inner joins drop
            // sales whose customer, company or fiscal record is missing, and only the first
            // matching row is used.
            const string sqlVenta = @"
                SELECT
                    v.Id,
                    v.Folio,
                    v.Total AS TotalPagado,
                    v.FormaPago         AS NumPedimento,      -- aproximación para usar en XML
                    v.FechaHoraUTC,
                    c.RFC               AS RfcReceptor,
                    f.NombreRazonSocial AS NombreReceptor,
                    f.AliasId           AS RegimenFiscalReceptor,
                    f.CodigoPostal      AS DomicilioFiscalReceptor
                FROM dbo.cc_expedientes v
                INNER JOIN dbo.ADM_Clientes   c ON v.Cliente   = c.Id
                INNER JOIN dbo.ADM_Empresas   e ON v.Empresa   = e.Id
                INNER JOIN dbo.CN_DatosFiscal f ON c.DatosFiscal_C = f.ClaveLlave
                WHERE v.ManagementId = @folio
                  AND v.Fecha >= @ini AND v.Fecha < @fin
                  AND v.Total = @total;
            ";

            var venta = await con.QueryFirstOrDefaultAsync<POS_Venta>(sqlVenta, new
            {
                folio,
                total,
                ini = firstDay,
                fin = lastDay
            });

            // Returns before running the detail query when no sale matches.
            if (venta == null) return null;

            const string sqlDet = @"
                SELECT
                    d.ManagementId,
                    d.NombreProducto AS ProductoDescripcion
                FROM dbo.cc_expedientes_detalle d
                WHERE d.ManagementId = @id;
            ";

            // Detail rows are read on the same connection, keyed by venta.Id, and copied into a
            // list owned by the sale. No rows give an empty list.
            var dets = await con.QueryAsync<POS_VentaDetalle>(sqlDet, new { id = venta.Id });
            venta.Detalles = dets.ToList();

            // Devolver la venta con sus detalles
            return venta;
        }

        // --------------------------------------------------------
        // 2. BUSCAR CLIENTE POR RFC
        // --------------------------------------------------------
        public async Task<FiscalData?> ObtenerClientePorRFCAsync(string rfc)
        {
            // Always uses the default connection string, whichever company is active.
            using var con = new SqlConnection(_connZALSAZO);

            const string sql = @"
                SELECT TOP 1
                    c.Id             AS CustomerID,
                    c.BusinessEntityID AS BusinessEntityID,
                    f.RFC            AS RFC,
                    f.NombreRazonSocial AS Nombre,
                    f.AliasId        AS RegimenFiscal,
                    f.CodigoPostal   AS CodigoPostal,
                    f.Email          AS Email
                FROM dbo.ADM_Clientes c
                JOIN dbo.CN_DatosFiscal f ON c.DatosFiscal_C = f.ClaveLlave
                WHERE f.RFC = @rfc;
            ";

            // Returns the first customer whose fiscal record carries this RFC, or null when none
            // does.
            return await con.QueryFirstOrDefaultAsync<FiscalData>(sql, new { rfc });
        }

        // --------------------------------------------------------
        // 3. REGISTRAR CLIENTE NUEVO
        // --------------------------------------------------------
        public async Task<FiscalData> RegistrarClienteFiscalAsync(FiscalData model, string? emp = null)
        {
            using var con = new SqlConnection(GetConnFor(emp));
            // Dapper opens the connection by itself for single commands, but BeginTransaction
            // needs a connection that is already open.
            if (con.State != ConnectionState.Open) await con.OpenAsync();
            // All three inserts run inside this transaction, so a failure leaves none of them
            // stored.
            using var trans = con.BeginTransaction();

            try
            {
                // Insertar Entidad de Negocio
                const string sqlEntidad = @"
                    INSERT INTO dbo.ADM_Entidades_de_Negocio(Nombre)
                    VALUES (@Nombre);
                    SELECT CAST(SCOPE_IDENTITY() AS INT);
                ";

                // SCOPE_IDENTITY in the same batch returns the identity generated by this insert,
                // so inserts made in other scopes cannot change the id.
                var businessEntityId = await con.QuerySingleAsync<int>(
                    sqlEntidad,
                    new { Nombre = model.Nombre },
                    transaction: trans
                );

                // Insertar Datos Fiscales
                const string sqlFiscal = @"
                    INSERT INTO dbo.CN_DatosFiscal(BusinessEntityID, RFC, CodigoPostal, Email)
                    VALUES (@beId, @RFC, @CP, @Email);
                ";

                await con.ExecuteAsync(
                    sqlFiscal,
                    new
                    {
                        beId = businessEntityId,
                        RFC = model.RFC,
                        CP = model.CodigoPostal,
                        Email = model.Email
                    },
                    transaction: trans
                );

                // Insertar Cliente y obtener Id
                const string sqlCliente = @"
                    INSERT INTO dbo.ADM_Clientes(BusinessEntityID, DatosFiscal_C)
                    SELECT @beId, f.ClaveLlave
                    FROM dbo.CN_DatosFiscal f
                    WHERE f.BusinessEntityID = @beId;
                    SELECT CAST(SCOPE_IDENTITY() AS INT);
                ";

                // The customer row points at the same business entity id as the fiscal data row
                // and carries that row's key, which links all three records.
                var customerId = await con.QuerySingleAsync<int>(
                    sqlCliente,
                    new { beId = businessEntityId },
                    transaction: trans
                );

                trans.Commit();

                // Ids are written back only after the commit succeeds, and the caller's own
                // instance is returned.
                model.BusinessEntityID = businessEntityId;
                model.CustomerID = customerId;

                return model;
            }
            catch
            {
                // Undoes the inserts already made, then rethrows the original exception with its
                // stack trace unchanged.
                trans.Rollback();
                throw;
            }
        }

        public async Task<CfdiRutas?> ObtenerRutasCFDIAsync(long documentId, string? emp = null)
        {
            // A non-positive id returns null without opening a connection.
            if (documentId <= 0) return null;

            using var con = new SqlConnection(GetConnFor(emp));

            // Both paths come from LEFT JOINs, so either one is null when its property id is
            // unset. A document with no email row gives null.
            const string sql = @"
SELECT TOP (1)
    pv_xml.Value AS PathOnlyXml,
    pv_all.Value AS PathAllFiles
FROM dbo.dtl_documents_SAT_CFDI_Email cfe
LEFT JOIN dbo.cat_rel_SAT_CFDI_Properties_Values pv_xml
    ON pv_xml.Id = cfe.PropertyId
LEFT JOIN dbo.cat_rel_SAT_CFDI_Properties_Values pv_all
    ON pv_all.Id = cfe.PropertyAllFilesId
WHERE cfe.Documents_Id = @id;
";

            return await con.QueryFirstOrDefaultAsync<CfdiRutas>(
                sql,
                new { id = documentId }
            );
        }
    }
}
