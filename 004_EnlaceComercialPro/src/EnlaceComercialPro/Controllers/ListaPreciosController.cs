/*
 * Serves the price-list pages and their JSON data from the company's SQL Server database through
 * Dapper. The data endpoints check the caller's first role claim before querying, build
 * per-product prices for either the general list or one chosen customer, list customers with their
 * list type, and record or read back price-list actions in a log table. Every endpoint opens its
 * own connection from the company context and turns any exception into a 500 response carrying the
 * message.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using System.Security.Claims;

namespace EnlaceComercialPro.Controllers
{
    [Authorize(Roles = "Admin,Gerente")]
    [ApiController]
    [RequiresModule("MOD_LISTAPRECIOS", "MOD_COMERCIAL")]
    public class ListaPreciosController : Controller
    {
        private readonly EnlaceComercialPro.Services.ICompanyContext _companyContext;
        /// <summary>
        /// Read from the company context on every access rather than stored at construction, so
        /// each new connection uses whatever string the context holds at that moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;
        public ListaPreciosController(IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }


        [HttpGet("/api/EnlaceComercialPro/lista-precios")]
        public IActionResult VistaListaPrecios()
        {
            // Only the first role claim is compared: Admin or Staff gets the admin view, and any
            // other role that passes the class attribute gets the client view.
            ViewData["MenuActivo"] = "ListaPrecios";
            var rolUsuario = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
            if (rolUsuario == "Admin" || rolUsuario == "Staff")
            {
                return View("~/Views/EnlaceComercialPro/ListaPreciosAdmin.cshtml");
            }
            return View("~/Views/EnlaceComercialPro/ListaPreciosCliente.cshtml");
        }

        [HttpGet("/api/EnlaceComercialPro/lista-precios-admin")]
        public async Task<IActionResult> GetListaPreciosAdmin([FromQuery] int? clienteId = null)
        {
            try
            {
                var rolUsuario = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                // Forbid returns 403 here, even though the class attribute also admits the Gerente
                // role.
                if (rolUsuario != "Admin" && rolUsuario != "Staff") return Forbid();

                using (var db = new SqlConnection(_connectionString))
                {
                    // Determinar el nombre de la columna de tipo de lista si se seleccionó un cliente
                    string columnaCliente = "General";
                    // With no customer, or an id of zero or less, the extra column stays
                    // "General". If the lookup finds no matching type, it yields null and no extra
                    // column is added later.
                    if (clienteId.HasValue && clienteId.Value > 0)
                    {
                        columnaCliente= await db.QueryFirstOrDefaultAsync<string>(@"
                        SELECT ct.CustomerTypeName
                        FROM orgCustomer c WITH(NOLOCK)
                        INNER JOIN vwLBSCustomerTypeList ct WITH(NOLOCK) ON c.CustomerTypeID = ct.CustomerTypeID
                        WHERE c.BusinessEntityID = @clienteId", new { clienteId = clienteId });
                    }

                    // Historial counts document lines per product, not quantities, and only counts
                    // lines that are not cancelled or deleted. With @clienteId = 0 it counts
                    // across all customers. The customer join uses NULLIF so that 0 matches no
                    // customer, which leaves the two special-price joins empty. The price then
                    // falls back in this order: the customer price, then the customer-type price,
                    // then PriceList, with zeros skipped. For example, a customer price of 0, a
                    // type price of 12.5 and a list price of 10 give 12.5. EscalasJson holds the
                    // volume tiers as a JSON array, or NULL when the product has none.
                    string sql = @"
                    WITH Historial AS (
                        SELECT 
                            d.ProductID,
                            COUNT(d.ProductID) AS Frecuencia
                        FROM docDocument doc WITH(NOLOCK)
                        INNER JOIN docDocumentItem d WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
                        WHERE (@clienteId = 0 OR doc.BusinessEntityID = @clienteId)
                          AND doc.CancelledOn IS NULL
                          AND d.DeletedOn IS NULL
                        GROUP BY d.ProductID
                    )
                    SELECT
                        p.ProductID,
                        p.ProductKey,
                        p.ProductKey AS AltID,
                        p.ProductName,
                        p.ProductKey AS ClaveProdServ,
                        '' AS Impuestos,
                        p.Category1,
                        ISNULL(p.PriceList, 0) AS General,
                        ISNULL(NULLIF(csp.SalePrice, 0), ISNULL(NULLIF(sp.SalePrice, 0), p.PriceList)) AS PrecioCalculado,
                        ISNULL(h.Frecuencia, 0) AS Frecuencia,
                        ISNULL(op.SalePriceTypeID, 0) AS SalePriceTypeID,
                        (SELECT VolumeUntil, SalePricePercent FROM orgProductPriceVolume pv WITH(NOLOCK) WHERE pv.ProductID = p.ProductID ORDER BY VolumeUntil ASC FOR JSON PATH) AS EscalasJson
                    FROM vwLBSProductList p WITH(NOLOCK)
                    LEFT JOIN orgProduct op WITH(NOLOCK) ON p.ProductID = op.ProductID
                    LEFT JOIN Historial h ON p.ProductID = h.ProductID
                    LEFT JOIN orgCustomer c WITH(NOLOCK) ON c.BusinessEntityID = NULLIF(@clienteId, 0) AND c.DeletedOn IS NULL
                    LEFT JOIN orgProductCustomerTypeSalePrice sp WITH(NOLOCK) ON p.ProductID = sp.ProductID AND c.CustomerTypeID = sp.CustomerTypeID
                    LEFT JOIN orgProductCustomerSalePrice csp WITH(NOLOCK) ON p.ProductID = csp.ProductID AND c.CustomerID = csp.CustomerID
                    WHERE p.ForSale = 'SI'
                    ORDER BY p.ProductName";

                    var resultados = await db.QueryAsync<dynamic>(sql, new { clienteId = clienteId ?? 0 });

                    // Casting the Dapper rows to dictionaries lets new keys be added to each row.
                    // The rows then serialize as flat objects.
                    var listaDinamica = resultados.Select(x => (IDictionary<string, object>)x).ToList();
                    foreach (var fila in listaDinamica)
                    {
                        // Falls back to General when the SQL coalescing still yields null, which
                        // happens when every price source is null. General is then 0.
                        var precio = fila["PrecioCalculado"] ?? fila["General"];
                        fila["PrecioSinImpuesto"] = precio;
                        if (columnaCliente != null)
                        {
                            // Copies the price under the customer's list-type name. This gives the
                            // client a column named after that type. In the general case it
                            // overwrites General with the same effective price.
                            fila[columnaCliente] = precio;
                        }
                    }

                    // The column name is sent so the client knows which key in each row holds the
                    // customer price. Null is reported as "General".
                    return Ok(new { lista = listaDinamica, nombreColumnaCliente = columnaCliente ?? "General" });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        /// <summary>
        /// Records an action against a customer. Beyond the class attribute, no role check is made
        /// here.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/registrar-accion-lista")]
        public async Task<IActionResult> RegistrarAccionLista([FromBody] AccionListaReq req)
        {
            try
            {
                using (var db = new SqlConnection(_connectionString))
                {
                    var usuario = User.Identity?.Name ?? "Desconocido";
                    var ip = Request.Headers["CF-Connecting-IP"].FirstOrDefault()
                          ?? Request.Headers["X-Forwarded-For"].FirstOrDefault()
                          ?? HttpContext.Connection.RemoteIpAddress?.ToString()
                          ?? "0.0.0.0";

                    int clienteId = req.ClienteId;
                    // A body id of zero or less falls back to the "ClienteId" claim. If that claim
                    // is missing or not an integer, TryParse leaves 0.
                    if (clienteId <= 0)
                    {
                        var idClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                        int.TryParse(idClaim, out clienteId);
                    }

                    // Creates the log table on first use, or adds the IP column to an existing
                    // table that lacks it, before inserting. This lets the insert's column list
                    // always match the table. Fecha takes the server's GETDATE() default.
                    string sql = @"
                    IF NOT EXISTS (SELECT * FROM sys.tables WHERE name = 'ECP_LogPrecios')
                    BEGIN
                        CREATE TABLE ECP_LogPrecios (
                            ID INT IDENTITY(1,1) PRIMARY KEY,
                            ClienteId INT,
                            Accion VARCHAR(50),
                            Usuario VARCHAR(100),
                            IP VARCHAR(50),
                            Fecha DATETIME DEFAULT GETDATE()
                        )
                    END
                    ELSE
                    BEGIN
                        IF NOT EXISTS (SELECT * FROM sys.columns WHERE Name = 'IP' AND Object_ID = OBJECT_ID('ECP_LogPrecios'))
                        BEGIN
                            ALTER TABLE ECP_LogPrecios ADD IP VARCHAR(50)
                        END
                    END

                    INSERT INTO ECP_LogPrecios (ClienteId, Accion, Usuario, IP)
                    VALUES (@idCliente, @Accion, @Usuario, @ip)";

                    await db.ExecuteAsync(sql, new { idCliente = clienteId, Accion = req.Accion, Usuario = usuario, ip = ip });
                    return Ok(new { success = true });
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [HttpGet("/api/EnlaceComercialPro/clientes-lista-precios")]
        public async Task<IActionResult> GetClientesListaPrecios()
        {
            try
            {
                var rolUsuario = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                // Same first-role check as the price endpoint.
                if (rolUsuario != "Admin" && rolUsuario != "Staff") return Forbid();

                using (var db = new SqlConnection(_connectionString))
                {
                    // Customers whose entity or type has no match are dropped by the inner joins.
                    // Deleted customers are excluded.
                    string sql = @"
                    SELECT DISTINCT
                        c.BusinessEntityID AS id,
                        b.OfficialName     AS nombre,
                        ct.CustomerTypeName AS tipoLista
                    FROM orgCustomer c WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                    INNER JOIN vwLBSCustomerTypeList ct WITH(NOLOCK) ON c.CustomerTypeID = ct.CustomerTypeID
                    WHERE c.DeletedOn IS NULL
                    ORDER BY b.OfficialName";

                    var clientes = await db.QueryAsync<dynamic>(sql);
                    // Returned as dictionaries so each row serializes with the id, nombre and
                    // tipoLista keys from the SQL aliases.
                    return Ok(clientes.Select(x => (IDictionary<string, object>)x).ToList());
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }

        [HttpGet("/api/EnlaceComercialPro/logs-lista-precios")]
        public async Task<IActionResult> GetLogsListaPrecios()
        {
            try
            {
                var rolUsuario = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                if (rolUsuario != "Admin" && rolUsuario != "Staff") return Forbid();

                using (var db = new SqlConnection(_connectionString))
                {
                    // Returns the 100 newest entries. The LEFT JOIN keeps entries whose ClienteId,
                    // including 0, matches no business entity, and those show a null Cliente.
                    // Until the first action has been recorded, the table may not exist, and the
                    // query then lands in the 500 branch.
                    string sql = @"
                    SELECT TOP 100
                        l.ID,
                        b.OfficialName as Cliente,
                        l.Accion,
                        l.Usuario,
                        l.IP,
                        l.Fecha
                    FROM ECP_LogPrecios l
                    LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON l.ClienteId = b.BusinessEntityID
                    ORDER BY l.Fecha DESC";

                    var logs = await db.QueryAsync<dynamic>(sql);
                    return Ok(logs.Select(x => (IDictionary<string, object>)x).ToList());
                }
            }
            catch (Exception ex) { return StatusCode(500, new { error = ex.Message }); }
        }
    }
}
