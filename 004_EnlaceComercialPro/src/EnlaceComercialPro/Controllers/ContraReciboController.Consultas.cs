/*
 * Serves read-only JSON queries over invoices, payments, customers and recent payment receipts.
 * Some endpoints pass the work to `_dashboardRepository`. The others open their own
 * `SqlConnection` from `_connectionString` for each request and return Dapper's dynamic rows as
 * dictionaries, so column aliases become the JSON keys. `GetPagosResumen`, `GetFacturasPendientes`
 * and `GetHistorialPagosRecientes` read the `ClienteId` and role claims. A caller with a nonzero
 * `ClienteId` claim whose role is neither Admin nor Staff is limited to that customer, whatever id
 * the request carries. Most endpoints turn exceptions into a 500 with the message, but the two
 * that use only `try`/`finally` let exceptions propagate.
 */
using Microsoft.AspNetCore.Mvc;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using System.Linq;
using Dapper;
using System.Data.Common;

namespace EnlaceComercialPro.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// The URL gives month, year, customer, but the repository call receives them as customer,
        /// month, year.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/facturas/{mes}/{anio}/{idCliente}")]
        public async Task<IActionResult> GetFacturasMesCliente(int mes, int anio, int idCliente)
        {
            try 
            {
                // Reutilizamos el método existente asegurándonos de filtrar por cliente
                var movs = await _dashboardRepository.ObtenerFacturasClienteAsync(idCliente, mes, anio);
                return Json(movs);
            } 
            catch (Exception ex) 
            { 
                // Any repository failure becomes a 500 whose body carries only the exception
                // message.
                return StatusCode(500, new { mensaje = ex.Message }); 
            }
        }

        [HttpGet("/api/EnlaceComercialPro/pagos-resumen")]
        public async Task<IActionResult> GetPagosResumen([FromQuery] int clienteId, [FromQuery] int? mes, [FromQuery] int? anio)
        {
            try
            {
                // The using declaration disposes the connection when the method returns; Dapper
                // opens the closed connection itself for the query.
                using var db = new SqlConnection(_connectionString);
                // Claim override: with claim "17" and a role other than Admin or Staff,
                // `clienteId` becomes 17 regardless of the query string; with claim "0", no claim,
                // or an Admin or Staff role, the query value stands. A non-numeric claim makes
                // `int.Parse` throw, which ends in the 500 branch.
                var clienteIdClaim = this.User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                var rol = this.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
                if (!string.IsNullOrEmpty(clienteIdClaim) && clienteIdClaim != "0" && rol != "Admin" && rol != "Staff") clienteId = int.Parse(clienteIdClaim);
                // Each missing parameter falls back on its own to the server clock, so a request
                // giving only `anio` uses the current month of that year.
                var mesF = mes ?? DateTime.Now.Month;
                var anioF = anio ?? DateTime.Now.Year;

                // One pass computes three conditional sums over the same rows. PagosMes needs
                // month and year to match, PagosAnio only the year, and PagosHistoricos takes
                // every non-cancelled row of document type 31 for the customer. ISNULL turns the
                // empty-set NULL into 0.
                var sql = @"
                    SELECT 
                        ISNULL(SUM(CASE WHEN MONTH(DateOperation) = @mesActual AND YEAR(DateOperation) = @anioActual THEN Amount ELSE 0 END), 0) as PagosMes,
                        ISNULL(SUM(Amount), 0) as PagosHistoricos,
                        ISNULL(SUM(CASE WHEN YEAR(DateOperation) = @anioActual THEN Amount ELSE 0 END), 0) as PagosAnio
                    FROM docFinancialOperation WITH(NOLOCK)
                    WHERE DocumentTypeID=31 AND BusinessEntityID=@clienteId AND CancelledOn IS NULL
                ";
                
                // An aggregate without GROUP BY yields one row even when nothing matches, so the
                // zero fallback below is reached only if no row is returned.
                var res = await db.QueryFirstOrDefaultAsync(sql, new { clienteId, mesActual = mesF, anioActual = anioF });
                
                if (res != null) {
                    // Dapper's dynamic row is read as a dictionary keyed by the SQL aliases, and
                    // the values are re-emitted under camelCase names.
                    var dict = (IDictionary<string, object>)res;
                    return Ok(new { 
                        pagosMes = dict["PagosMes"], 
                        pagosHistoricos = dict["PagosHistoricos"],
                        pagosAnio = dict["PagosAnio"]
                    });
                }
                
                // Same response shape as the success path, with literal zeros.
                return Ok(new { pagosMes = 0, pagosHistoricos = 0, pagosAnio = 0 });
            }
            catch (Exception ex) 
            { 
                return StatusCode(500, new { mensaje = ex.Message }); 
            }
        }

        /// <summary>
        /// Here the arguments reach the repository in URL order: month, year, customer.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/pagos/{mes}/{anio}/{idCliente}")]
        public async Task<IActionResult> GetPagosMesCliente(int mes, int anio, int idCliente)
        {
            try 
            {
                // Delegamos a ObtenerPagosPeriodoAsync con filtro clienteId.
                var pagos = await _dashboardRepository.ObtenerPagosPeriodoAsync(mes, anio, idCliente);
                return Json(pagos);
            } 
            catch (Exception ex) 
            { 
                return StatusCode(500, new { mensaje = ex.Message }); 
            }
        }

        /// <summary>
        /// Unlike the payment endpoints, this one applies no claim-based restriction to the
        /// customer list.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/clientes")]
        public async Task<IActionResult> GetClientes([FromQuery] bool mostrarTodos = false)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                
                // Mantenimiento a Llave Maestra: Filtrar by default, mostrar todos si el checkbox está activo
                var sqlBase = !mostrarTodos 
                   ? @"SELECT DISTINCT c.BusinessEntityID, b.OfficialName, c.BusinessEntityID as id, b.OfficialName as cliente, 
                              c.BusinessEntityID as IdCliente, b.OfficialName as NombreCliente, b.OfficialName as Nombre,
                              c.BusinessEntityID as value, b.OfficialName as text, m.BusinessEntityEmail as email
                       FROM ECP_ContraRecibos cr
                       INNER JOIN orgCustomer c WITH(NOLOCK) ON cr.BusinessEntityID = c.BusinessEntityID
                       INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                       LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON c.BusinessEntityID = m.BusinessEntityID
                       WHERE c.DeletedOn IS NULL
                       ORDER BY b.OfficialName"
                   : @"SELECT c.BusinessEntityID, b.OfficialName, c.BusinessEntityID as id, b.OfficialName as cliente, 
                              c.BusinessEntityID as IdCliente, b.OfficialName as NombreCliente, b.OfficialName as Nombre,
                              c.BusinessEntityID as value, b.OfficialName as text, m.BusinessEntityEmail as email
                       FROM orgCustomer c WITH(NOLOCK)
                       INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                       LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON c.BusinessEntityID = m.BusinessEntityID
                       WHERE c.DeletedOn IS NULL
                       ORDER BY b.OfficialName";

                var qFull = await db.QueryAsync(sqlBase);
                
                // The cast to `IDictionary` makes the serializer write each column alias as a key
                // instead of treating the dynamic row as an opaque object.
                return Ok(qFull.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex) 
            { 
                return StatusCode(500, new { mensaje = "Fallo SQL al cargar clientes: " + ex.Message }); 
            }
        }

        [HttpGet("/api/EnlaceComercialPro/facturas-pendientes")]
        public async Task<IActionResult> GetFacturasPendientes(int clienteId, [FromQuery] string inicio, [FromQuery] string fin)
        {
            // The connection is created outside the `try` and disposed in `finally`. There is no
            // `catch`, so SQL or parse errors reach the ASP.NET pipeline instead of producing a
            // 500 with a message body.
            DbConnection db = new SqlConnection(_connectionString);
            try
            {
                var clienteIdClaim = this.User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                var rol = this.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
                if (!string.IsNullOrEmpty(clienteIdClaim) && clienteIdClaim != "0" && rol != "Admin" && rol != "Staff") clienteId = int.Parse(clienteIdClaim);
                // Selects document type 5 rows of the customer that are not cancelled, still have
                // a balance above 0.01, and whose folio appears in no receipt detail belonging to
                // the same customer. A balance of exactly one cent is therefore excluded.
                var sql = @"
                SELECT doc.Folio as folio, CONVERT(VARCHAR, doc.DateDocument, 103) as fechaFactura, doc.Title as planta, doc.Total as total, doc.Balance as saldo 
                FROM docDocument doc WITH(NOLOCK) 
                WHERE doc.DocumentTypeID = 5
                  AND doc.BusinessEntityID = @clienteId 
                  AND doc.CancelledOn IS NULL 
                  AND doc.Balance > 0.01 
                  AND NOT EXISTS (
                      SELECT 1 FROM ECP_DetalleFacturas df WITH(NOLOCK)
                      INNER JOIN ECP_ContraRecibos cr WITH(NOLOCK) ON df.IdContraRecibo = cr.IdContraRecibo 
                      WHERE df.Folio = doc.Folio AND cr.BusinessEntityID = @clienteId
                  )";

                // The date filters are appended only when supplied. All three parameters are
                // always bound, and an unused parameter does no harm.
                if (!string.IsNullOrEmpty(inicio))
                {
                    sql += " AND doc.DateDocument >= @inicio ";
                }
                if (!string.IsNullOrEmpty(fin))
                {
                    // `fin` arrives as text and gets " 23:59:59" concatenated in SQL, so invoices
                    // dated any time on the end day are included.
                    sql += " AND doc.DateDocument <= @fin + ' 23:59:59' ";
                }

                // ORDER BY is appended last because it must follow every optional WHERE clause.
                sql += " ORDER BY doc.DateDocument ASC";

                var q = await db.QueryAsync(sql, new { clienteId, inicio, fin });
                return Ok(q.Select(x => (IDictionary<string, object>)x).ToList());
            }
            finally
            {
                db?.Dispose();
            }
        }

        /// <summary>
        /// Returns the plants whose `IdClienteLorlerel` equals the route value. `[NonAction]` keeps
        /// ASP.NET from exposing it as an action despite its route attribute.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/plantas/{clienteId}")]
        public async Task<IActionResult> GetPlantas(int clienteId)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var q = await db.QueryAsync("SELECT IdPlanta, NombrePlanta FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId", new { clienteId });
                return Ok(q.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { mensaje = ex.Message });
            }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/pagos-factura/{folio}")]
        public async Task<IActionResult> GetPagosFactura(string folio)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Lists every payment applied to the invoice with the given folio, through
                // document, payment link and financial operation, with both document and operation
                // uncancelled. The LEFT JOIN leaves UUID null when the view has no row, and ISNULL
                // keeps FolioInterno from becoming NULL when prefix or number is missing.
                var sql = @"SELECT fo.DateOperation AS Fecha, ISNULL(fo.FolioPrefix, '') + ISNULL(fo.DocumentNumber, '') AS FolioInterno, vws.CFDIFolioFiscal AS UUID, dp.Amount AS MontoAbonado
FROM docDocument doc WITH(NOLOCK) INNER JOIN docDocumentPayment dp WITH(NOLOCK) ON doc.DocumentID = dp.DocumentID INNER JOIN docFinancialOperation fo WITH(NOLOCK) ON dp.FinancialOperationID = fo.FinancialOperationID LEFT JOIN vwLBSDocumentCFDFinancialOperationStatus vws WITH(NOLOCK) ON fo.FinancialOperationID = vws.FinancialOperationID WHERE doc.Folio = @folio AND doc.CancelledOn IS NULL AND fo.CancelledOn IS NULL";
                var q = await db.QueryAsync(sql, new { folio });
                return Ok(q.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                // Unlike its neighbours, this endpoint returns the bare message string, not an
                // object.
                return StatusCode(500, ex.Message);
            }
        }

        [HttpGet("/api/EnlaceComercialPro/historial-pagos-recientes")]
        public async Task<IActionResult> GetHistorialPagosRecientes()
        {
            // Built like `GetFacturasPendientes`: disposal in `finally` and no `catch`.
            DbConnection db = new SqlConnection(_connectionString);
            try
            {
                var clienteIdClaim = this.User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                var rol = this.User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
                bool esCliente = !string.IsNullOrEmpty(clienteIdClaim) && clienteIdClaim != "0" && rol != "Admin" && rol != "Staff";

                // Returns at most 50 rows, newest upload first. The customer name falls back from
                // the official name to the JSON acuse's `cliente` field and then to 'S/C'.
                // `clienteId` prefers the receipt's entity and otherwise reads `clienteId` from
                // the JSON, and the customer filter uses that same expression. `fechaPago` falls
                // back to the upload date.
                var sql = @"
                SELECT TOP 50
                    p.FolioRecepcion as folioRecepcion, p.IdContraRecibo as idContraRecibo, 
                    COALESCE(b.OfficialName, JSON_VALUE(p.JSON_Acuse, '$.cliente'), 'S/C') as cliente,
                    c.FechaCR as fechaCR, c.Planta as planta,
                    ISNULL(p.FechaPago, p.FechaCarga) as fechaPago, 
                    p.MontoValidado as montoValidado,
                    p.JSON_Acuse as jsonAcuse, p.Usuario as usuario, p.Empresa as empresa, 
                    COALESCE(c.BusinessEntityID, CAST(JSON_VALUE(p.JSON_Acuse, '$.clienteId') AS INT)) as clienteId,
                    p.RutaArchivo as rutaArchivo
                FROM ECP_PagosRecibidos p
                LEFT JOIN ECP_ContraRecibos c ON p.IdContraRecibo = c.IdContraRecibo
                LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID" + 
                (esCliente ? " WHERE COALESCE(c.BusinessEntityID, CAST(JSON_VALUE(p.JSON_Acuse, '$.clienteId') AS INT)) = @ClienteId" : "") +
                " ORDER BY p.FechaCarga DESC";

                // A parameter object is sent only when the WHERE clause was appended. `esCliente`
                // being true guarantees the claim is non-empty, hence the null-forgiving operator.
                var q = await db.QueryAsync(sql, esCliente ? new { ClienteId = int.Parse(clienteIdClaim!) } : (object?)null);
                return Ok(q.Select(x => (IDictionary<string, object>)x).ToList());
            }
            finally
            {
                db?.Dispose();
            }
        }
    }
}
