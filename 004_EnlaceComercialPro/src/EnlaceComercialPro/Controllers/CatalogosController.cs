/*
 * Serves catalog screens for customers, suppliers, companies and customer types: list methods read
 * the active company's SQL Server database through Dapper, while save methods forward the posted
 * JSON unchanged to a bridge service and relay its answer. Database methods open their own
 * connection per call from ICompanyContext's connection string, so the database in use follows the
 * company context. Customer helpers add RFC checks through RfcValidator, a parallel RFC search
 * across the other discovered company databases, lock and unlock with a best-effort audit row, and
 * bulk correction of the person type by RFC length. ProcesarCSF extracts fiscal data from an
 * uploaded CSF PDF with PdfPig, helped by two word-splitting routines at the end. A CRM quotation
 * can be sent to the bridge as an invoice, after which the quotation and its prospect are marked
 * closed.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using Dapper;
using System.Data;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// Each action needs an authenticated user; RecalcularTipoPersona also demands one of three roles.
/// </summary>
[Authorize]
[Route("api/EnlaceComercialPro")]
public class CatalogosController : Controller
{
    /// <summary>
    /// Creates the HttpClient used for bridge calls; the calls pass relative paths such as
    /// sdk/clientes, which only resolve if the created client carries a base address.
    /// </summary>
    private readonly BridgeHttpClientFactory _bridgeFactory;
    /// <summary>
    /// Bridge base URL from AppSettings:BridgeUrl, normalized in the constructor to end in exactly
    /// one slash.
    /// </summary>
    private readonly string _bridgeUrl;
    /// <summary>
    /// Source of the connection string; BuscarPorRfc also reads its catalog name to leave the
    /// active database out of the search.
    /// </summary>
    private readonly ICompanyContext _companyContext;
    /// <summary>
    /// Lists the company databases that BuscarPorRfc searches.
    /// </summary>
    private readonly IEmpresaDiscoveryService _discovery;
    /// <summary>
    /// Evaluated on every access rather than cached, so each call uses whatever connection string
    /// the company context holds at that moment.
    /// </summary>
    private string _connectionString => _companyContext.ConnectionString;

    public CatalogosController(IConfiguration configuration, BridgeHttpClientFactory bridgeFactory, ICompanyContext companyContext, IEmpresaDiscoveryService discovery)
    {
        _companyContext = companyContext;
        _bridgeFactory = bridgeFactory;
        _discovery = discovery;
        // TrimEnd removes any number of trailing slashes before one is appended, so a configured
        // value ending in two slashes ends in one, and a missing setting falls back to the
        // localhost default.
        _bridgeUrl = (configuration["AppSettings:BridgeUrl"] ?? "http://localhost:5001").TrimEnd('/') + "/";
    }

    /// <summary>
    /// Lista todas las familias (departamentos) de productos desde SQL Server directo
    /// para llenar el filtro de categorías.
    /// </summary>
    [NonAction]
    [HttpGet("productos/familias")]
    public async Task<IActionResult> GetFamilias()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Returns category id and name pairs aliased to ProductCategoryID and CategoryName,
            // sorted by name; Dapper's untyped QueryAsync yields dynamic rows carrying those
            // aliases.
            var familias = await db.QueryAsync(
                @"SELECT ProductCategory1ID AS ProductCategoryID, Category1 AS CategoryName 
                  FROM orgProductCategory1 
                  ORDER BY Category1");

            return Ok(familias);
        }
        catch (Exception ex)
        {
            // Any database error becomes a 500 with the exception message, the same shape used by
            // most methods here.
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("tipos-cliente")]
    public IActionResult TipoCliente()
    {
        // MenuActivo marks the highlighted menu entry and Title the page title; the view is named
        // by absolute path because its folder is not named after this controller.
        ViewData["MenuActivo"] = "TiposCliente";
        ViewData["Title"] = "Tipos de Cliente";
        return View("~/Views/EnlaceComercialPro/TipoCliente.cshtml");
    }

    [NonAction]
    [HttpGet("tipos-cliente/lista")]
    public async Task<IActionResult> GetTiposCliente()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Only customer types without DeletedOn are listed, ordered by id, with columns
            // aliased to Id, Nombre and Porcentaje.
            var sql = "SELECT CustomerTypeID AS Id, CustomerTypeName AS Nombre, ProfitPerc AS Porcentaje FROM orgCustomerType WHERE DeletedOn IS NULL ORDER BY CustomerTypeID";
            var tipos = await db.QueryAsync(sql);
            return Ok(tipos);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpPost("tipos-cliente/guardar")]
    public async Task<IActionResult> GuardarTipoCliente([FromBody] System.Text.Json.JsonElement data)
    {
        try
        {
            // GetProperty throws when id, nombre or porcentaje is missing and the typed getters
            // throw on a wrong JSON kind; either way the catch answers with a 500.
            int id = data.GetProperty("id").GetInt32();
            string nombre = data.GetProperty("nombre").GetString()!;
            double porcentaje = data.GetProperty("porcentaje").GetDouble();

            using var db = new SqlConnection(_connectionString);
            // Nothing is inserted here; the affected-row count is not read, so an id with no
            // matching row still returns the success message.
            var sql = "UPDATE orgCustomerType SET CustomerTypeName = @nombre, ProfitPerc = @porcentaje WHERE CustomerTypeID = @id";
            await db.ExecuteAsync(sql, new { nombre, porcentaje, id });
            
            return Ok(new { success = true, message = "Tipo de cliente actualizado." });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("clientes-sdk")]
    public IActionResult ClientesSDK()
    {
        // Same pattern as the other view methods: menu key, page title, absolute view path.
        ViewData["MenuActivo"] = "ClientesSDK";
        ViewData["Title"] = "Gestión de Clientes (SDK)";
        return View("~/Views/EnlaceComercialPro/ClientesSDK.cshtml");
    }

    [NonAction]
    [HttpGet("empresas-sdk")]
    public IActionResult EmpresasSDK()
    {
        // Menu key and title for the companies screen, whose list comes from GetEmpresasSDK.
        ViewData["MenuActivo"] = "EmpresasSDK";
        ViewData["Title"] = "Gestión de Empresas (SDK)";
        return View("~/Views/EnlaceComercialPro/EmpresasSDK.cshtml");
    }

    [NonAction]
    [HttpGet("proveedores-sdk")]
    public IActionResult ProveedoresSDK()
    {
        // Menu key and title for the suppliers screen, whose list and balances come from
        // GetProveedoresSDK and GetSaldosProveedor.
        ViewData["MenuActivo"] = "ProveedoresSDK";
        ViewData["Title"] = "Directorio de Proveedores";
        return View("~/Views/EnlaceComercialPro/ProveedoresSDK.cshtml");
    }

    [NonAction]
    [HttpPost("proveedores-sdk/guardar")]
    public async Task<IActionResult> GuardarProveedorSDK([FromBody] System.Text.Json.JsonElement data)
    {
        try
        {
            // The request body is re-sent verbatim as JSON to sdk/proveedores, with no validation
            // on this side.
            var client = _bridgeFactory.Create();
            var content = new StringContent(data.GetRawText(), System.Text.Encoding.UTF8, "application/json");
            var response = await client.PostAsync("sdk/proveedores", content);
            var responseString = await response.Content.ReadAsStringAsync();

            // A success status returns the bridge's body unchanged as application/json; any other
            // status becomes a 400 whose message embeds the bridge's raw text, so the bridge's own
            // status code is not passed on.
            if (response.IsSuccessStatusCode)
            {
                return Content(responseString, "application/json");
            }
            else
            {
                return BadRequest(new { success = false, message = "Error en Bridge SDK: " + responseString });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("proveedores-sdk/saldos/{proveedorId}")]
    public async Task<IActionResult> GetSaldosProveedor(int proveedorId, [FromQuery] int mes, [FromQuery] int anio)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // All five figures come from one batch wrapped in ISNULL(...,0), so a supplier with no
            // documents gets zeros rather than nulls. Month figures match MONTH and YEAR exactly;
            // year figures cover months 1 through mes of anio, so mes=4 sums months 1 to 4. The
            // Compras sums and the balance use documents of type 19, the Pagos sums use financial
            // operations of types 32 and 24 joined to the supplier's documents, and cancelled or
            // deleted rows are ignored throughout. SaldoActual ignores the period and adds every
            // positive Balance.
            var sql = @"
                    DECLARE @ComprasMes DECIMAL(18,2) = ISNULL((SELECT SUM(Total) FROM docDocument WHERE BusinessEntityID = @proveedorId AND DocumentTypeID = 19 AND CancelledOn IS NULL AND DeletedOn IS NULL AND MONTH(CreatedOn) = @mes AND YEAR(CreatedOn) = @anio), 0);
                    DECLARE @PagosMes DECIMAL(18,2) = ISNULL((SELECT SUM(Amount) FROM docFinancialOperation dfo INNER JOIN docDocument d ON dfo.DocumentID = d.DocumentID WHERE d.BusinessEntityID = @proveedorId AND dfo.DocumentTypeID IN (32, 24) AND dfo.CancelledOn IS NULL AND dfo.DeletedOn IS NULL AND MONTH(dfo.DateOperation) = @mes AND YEAR(dfo.DateOperation) = @anio), 0);
                    
                    DECLARE @ComprasAnio DECIMAL(18,2) = ISNULL((SELECT SUM(Total) FROM docDocument WHERE BusinessEntityID = @proveedorId AND DocumentTypeID = 19 AND CancelledOn IS NULL AND DeletedOn IS NULL AND YEAR(CreatedOn) = @anio AND MONTH(CreatedOn) <= @mes), 0);
                    DECLARE @PagosAnio DECIMAL(18,2) = ISNULL((SELECT SUM(Amount) FROM docFinancialOperation dfo INNER JOIN docDocument d ON dfo.DocumentID = d.DocumentID WHERE d.BusinessEntityID = @proveedorId AND dfo.DocumentTypeID IN (32, 24) AND dfo.CancelledOn IS NULL AND dfo.DeletedOn IS NULL AND YEAR(dfo.DateOperation) = @anio AND MONTH(dfo.DateOperation) <= @mes), 0);
                    
                    DECLARE @SaldoActual DECIMAL(18,2) = ISNULL((SELECT SUM(Balance) FROM docDocument WHERE BusinessEntityID = @proveedorId AND DocumentTypeID = 19 AND CancelledOn IS NULL AND DeletedOn IS NULL AND Balance > 0), 0);

                    SELECT @ComprasMes as comprasMes, @ComprasAnio as comprasAnio, @PagosMes as pagosMes, @PagosAnio as pagosAnio, @SaldoActual as saldoActual;
                ";
            // mes and anio bind to 0 when absent from the query string; month 0 matches no row, so
            // only saldoActual can then be non-zero.
            var res = await db.QueryFirstOrDefaultAsync(sql, new { proveedorId, mes, anio });
            return Ok(res ?? new { comprasMes = 0, comprasAnio = 0, pagosMes = 0, pagosAnio = 0, saldoActual = 0 });
        }
        catch
        {
             // Any exception, a connection failure included, yields the same all-zero object with
             // status 200 instead of an error status.
             return Ok(new { comprasMes = 0, comprasAnio = 0, pagosMes = 0, pagosAnio = 0, saldoActual = 0 });
        }
    }

    [NonAction]
    [HttpGet("clientes-sdk/lista")]
    public async Task<IActionResult> GetClientesSDK()
    {
        try
        {
            // Two schema probes come first, then one list query built from their results.
            using var db = new SqlConnection(_connectionString);
            // Schema-aware fallbacks: algunas instalaciones de BriteVex no tienen
            // ciertas columnas (BlackListStatusID en orgCustomer, Phone1/Email en
            // orgBusinessEntityMainInfo) y el SDK responde con 500 al cargar la lista.

            var miCols = (await db.QueryAsync<string>(
                @"SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS
                  WHERE TABLE_NAME='orgBusinessEntityMainInfo'")).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Each missing column is replaced by a typed NULL under the same alias, and the inner
            // OUTER APPLY does the same, so m always exposes Phone1 and Email and the result shape
            // does not change with the schema.
            string selPhone = miCols.Contains("Phone1") ? "m.Phone1" : "CAST(NULL AS NVARCHAR(50)) AS Phone1";
            string selEmail = miCols.Contains("Email") ? "m.Email" : "CAST(NULL AS NVARCHAR(200)) AS Email";

            // Same probe for orgCustomer; these expressions go inside the cust OUTER APPLY, which
            // is why they reference oc.
            var occCols = (await db.QueryAsync<string>(
                @"SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS
                  WHERE TABLE_NAME='orgCustomer'")).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // BloquearCliente and DesbloquearCliente write this column, which drives EstaBloqueado
            // below.
            string selBlack = occCols.Contains("BlackListStatusID") ? "oc.BlackListStatusID" : "CAST(NULL AS INT) AS BlackListStatusID";
            string selDel   = occCols.Contains("DeletedOn") ? "oc.DeletedOn" : "CAST(NULL AS DATETIME) AS DeletedOn";

            // Interpolation only inserts the fixed column expressions chosen above, never request
            // data. OUTER APPLY with TOP 1 keeps at most one main-info row and one customer row
            // per entity, so a customer is listed once, and an entity without those rows still
            // appears with nulls. EstaBloqueado is 1 when BlackListStatusID is above zero (null
            // counts as 0) or DeletedOn is set. BusinessEntityKey falls back from a non-empty
            // OfficialNumber to a non-empty BusinessEntityKey, then to thirteen zeros.
            string sql = $@"SELECT c.*, b.CompanyTypeName, cust.CustomerTypeID,
                           cust.BlackListStatusID, cust.DeletedOn,
                           CASE WHEN ISNULL(cust.BlackListStatusID, 0) > 0 OR cust.DeletedOn IS NOT NULL
                                THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS EstaBloqueado,
                           ISNULL(NULLIF(m.OfficialNumber, ''), ISNULL(NULLIF(b.BusinessEntityKey, ''), '0000000000000')) as BusinessEntityKey,
                           {selPhone}, {selEmail}
                           FROM vwLBSCustomerList c WITH(NOLOCK)
                           INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                           OUTER APPLY (SELECT TOP 1 mi.OfficialNumber,
                                                    {(miCols.Contains("Phone1") ? "mi.Phone1" : "CAST(NULL AS NVARCHAR(50)) AS Phone1")},
                                                    {(miCols.Contains("Email")  ? "mi.Email"  : "CAST(NULL AS NVARCHAR(200)) AS Email")}
                                        FROM orgBusinessEntityMainInfo mi WITH(NOLOCK)
                                        WHERE mi.BusinessEntityID = c.BusinessEntityID) m
                           OUTER APPLY (SELECT TOP 1 oc.CustomerTypeID, {selBlack}, {selDel}
                                        FROM orgCustomer oc WITH(NOLOCK)
                                        WHERE oc.BusinessEntityID = c.BusinessEntityID) cust
                           WHERE c.Deleted = 0
                           ORDER BY c.BusinessEntityID ASC";
            // The result is the dynamic rows as they are: every view column plus the extras.
            var clientes = await db.QueryAsync(sql);
            return Ok(clientes);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("empresas-sdk/lista")]
    public async Task<IActionResult> GetEmpresasSDK()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Deleted = 0 drops removed entities; the appended OfficialNumber column uses the same
            // fallback as the customer list: non-empty number, then non-empty key, then thirteen
            // zeros.
            var sql = @"SELECT e.*, 
                           ISNULL(NULLIF(e.OfficialNumber, ''), ISNULL(NULLIF(e.BusinessEntityKey, ''), '0000000000000')) as OfficialNumber 
                           FROM vwLBSBusinessEntityList e WITH(NOLOCK) 
                           WHERE e.Deleted = 0 
                           ORDER BY e.BusinessEntityID ASC";
            var empresas = await db.QueryAsync(sql);
            return Ok(empresas);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("proveedores-sdk/lista")]
    public async Task<IActionResult> GetProveedoresSDK()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // RFC falls back through non-empty values in order: OfficialNumber, NumRegIdTrib,
            // BusinessEntityKey, then thirteen zeros. The LEFT JOIN keeps suppliers with no
            // main-info row, and their RFC then comes from the later sources. Only entities with
            // an orgSupplier row are listed.
            var sql = @"SELECT b.BusinessEntityID as id, b.OfficialName as NombreProveedor, 
                           ISNULL(NULLIF(m.OfficialNumber, ''), ISNULL(NULLIF(b.NumRegIdTrib, ''), ISNULL(NULLIF(b.BusinessEntityKey, ''), '0000000000000'))) as RFC,
                           b.CompanyTypeName
                           FROM orgSupplier s WITH(NOLOCK)
                           INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON s.BusinessEntityID = b.BusinessEntityID
                           LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON b.BusinessEntityID = m.BusinessEntityID
                           WHERE b.DeletedOn IS NULL
                           ORDER BY b.BusinessEntityID ASC";
            var proveedores = await db.QueryAsync(sql);
            return Ok(proveedores);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpGet("clientes-sdk/catalogos")]
    public async Task<IActionResult> GetCatalogosCliente()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Note: engRefCombo.ItemID is the PK; Custom1 = internal numeric ID required by SDK.
            // We filter by CboGroupName using the exact group names found in the DB.
            var usoCfdi = await db.QueryAsync(
                @"SELECT Custom1 AS Id, SUBSTRING(ItemValue, 1, 100) AS Nombre 
                  FROM engRefCombo 
                  WHERE CboGroupName = 'Anexo20v40_UsoCFDI'
                  ORDER BY ItemValue");

            // Same shape as usoCfdi, for a different combo group.
            var metodoPago = await db.QueryAsync(
                @"SELECT Custom1 AS Id, SUBSTRING(ItemValue, 1, 100) AS Nombre 
                  FROM engRefCombo 
                  WHERE CboGroupName = 'Anexo20v33_MetodoDePago'
                  ORDER BY ItemValue");

            var formaPago = await db.QueryAsync(
                @"SELECT Custom1 AS Id, SUBSTRING(ItemValue, 1, 100) AS Nombre 
                  FROM engRefCombo 
                  WHERE CboGroupName = 'Anexo20v33_FormaPago'
                  ORDER BY ItemValue");

            var regimenFiscal = await db.QueryAsync(
                @"SELECT Custom1 AS Id, SUBSTRING(ItemValue, 1, 100) AS Nombre 
                  FROM engRefCombo 
                  WHERE CboGroupName = 'Anexo20v40_RegimenFiscal'
                  ORDER BY ItemValue");

            // Tipos de cliente (orgCustomerType): registros creables desde EC.PRO.
            var tipoCliente = await db.QueryAsync(
                @"SELECT CustomerTypeID AS Id, CustomerTypeName AS Nombre
                  FROM orgCustomerType
                  WHERE DeletedOn IS NULL
                  ORDER BY CustomerTypeName");

            // The five lists are sent together as one object; the queries run one after another on
            // one connection, and if any of them fails the whole response is a 500.
            return Ok(new {
                usoCfdi,
                metodoPago,
                formaPago,
                regimenFiscal,
                tipoCliente
            });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpPost("clientes-sdk/guardar")]
    public async Task<IActionResult> GuardarClienteSDK([FromBody] System.Text.Json.JsonElement data)
    {
        try
        {
            // Validar RFC antes de pasar al Bridge (defensa en capa de aplicación).
            string? rfcRaw = null;
            // The first of rfc, RFC and OfficialNumber found as a JSON string is used; names match
            // case-sensitively, and a non-string value falls through to the next name. If the body
            // is not a JSON object, TryGetProperty throws and the catch returns a 500.
            if (data.TryGetProperty("rfc", out var rfcEl) && rfcEl.ValueKind == System.Text.Json.JsonValueKind.String)
                rfcRaw = rfcEl.GetString();
            else if (data.TryGetProperty("RFC", out var rfcEl2) && rfcEl2.ValueKind == System.Text.Json.JsonValueKind.String)
                rfcRaw = rfcEl2.GetString();
            else if (data.TryGetProperty("OfficialNumber", out var rfcEl3) && rfcEl3.ValueKind == System.Text.Json.JsonValueKind.String)
                rfcRaw = rfcEl3.GetString();

            // A missing or blank RFC is not an error here: validation is skipped and the payload
            // goes to the bridge as it is.
            if (!string.IsNullOrWhiteSpace(rfcRaw))
            {
                // On failure the validator's Mensaje is returned twice, with a prefix in message
                // and alone in rfcInvalido, and the bridge is not called.
                var val = RfcValidator.Validar(rfcRaw);
                if (!val.EsValido)
                    return BadRequest(new { success = false, message = "RFC inválido: " + val.Mensaje, rfcInvalido = val.Mensaje });
            }

            var client = _bridgeFactory.Create();
            // The original JSON text is forwarded, not a normalized RFC, so the casing and spacing
            // sent by the client reach the bridge.
            var content = new StringContent(data.GetRawText(), System.Text.Encoding.UTF8, "application/json");
            var response = await client.PostAsync("sdk/clientes", content);
            var responseString = await response.Content.ReadAsStringAsync();

            // Same relay rule as the supplier save: the bridge body on success, a 400 with its
            // text otherwise.
            if (response.IsSuccessStatusCode)
            {
                return Content(responseString, "application/json");
            }
            else
            {
                return BadRequest(new { success = false, message = "Error en Bridge SDK: " + responseString });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Endpoint ligero para validar un RFC sin guardar nada.
    /// Útil para feedback en vivo en formularios (Crear Cliente, Importar CSF).
    /// </summary>
    [NonAction]
    [HttpPost("clientes-sdk/validar-rfc")]
    public IActionResult ValidarRfc([FromBody] ValidarRfcRequest req)
    {
        // req?.Rfc hands a null RFC to RfcValidator.Validar when the bound request itself is null,
        // instead of throwing here.
        var val = RfcValidator.Validar(req?.Rfc);
        // esValido and valido carry the same value, so callers can read either name.
        return Ok(new
        {
            esValido = val.EsValido,
            valido = val.EsValido,
            esGenerico = val.EsGenerico,
            tipoPersona = val.TipoPersona,
            rfc = val.Rfc,
            mensaje = val.Mensaje
        });
    }

    /// <summary>
    /// Busca un cliente por RFC en todas las bases de datos BriteVex (multi-empresa).
    /// Devuelve los datos del emisor en la empresa donde salió el match, para
    /// pre-llenar el formulario "Crear Cliente" desde el botón "Importar CSF".
    /// </summary>
    [NonAction]
    [HttpGet("clientes-sdk/buscar-por-rfc")]
    public async Task<IActionResult> BuscarPorRfc([FromQuery] string rfc)
    {
        // Blank input is answered with 400; an RFC that fails validation still gets a 200 with
        // success=true and an empty coincidencias array.
        if (string.IsNullOrWhiteSpace(rfc))
            return BadRequest(new { success = false, message = "RFC requerido." });

        // Trimmed and upper-cased once, so the same string is validated, searched and echoed;
        // BuscarEnEmpresaAsync compares it with a trimmed, upper-cased column value.
        var rfcNorm = rfc.Trim().ToUpperInvariant();
        var val = RfcValidator.Validar(rfcNorm);
        if (!val.EsValido)
            return Ok(new { success = true, coincidencias = new object[0], message = "RFC inválido — no se buscó." });

        // Excluir la empresa activa porque ese caso lo maneja el SDK natural vía Bridge.
        string activeDb = "";
        // If the connection string cannot be parsed, activeDb stays empty and no company is
        // excluded by name.
        try { activeDb = new SqlConnectionStringBuilder(_connectionString).InitialCatalog ?? ""; } catch { }

        List<EmpresaInfo> empresas;
        try
        {
            // The cached company list is used; forceRefresh is false.
            empresas = await _discovery.ListarEmpresasAsync(forceRefresh: false, ct: HttpContext.RequestAborted);
        }
        catch (Exception ex)
        {
            // A discovery failure is answered with a 500; failures inside single companies are
            // absorbed later and never reach this point.
            return StatusCode(500, new { success = false, message = "Error descubriendo empresas: " + ex.Message });
        }

        // Dedupe por DbName (multi-servidor: una DB puede aparecer en varios servidores
        // y consultar 5x lo mismo es desperdicio).
        var empresasAConsultar = empresas
            .Where(e => !string.Equals(e.DbName, activeDb, StringComparison.OrdinalIgnoreCase))
            .GroupBy(e => e.DbName, StringComparer.OrdinalIgnoreCase)
            .Select(g => g.First())
            .ToList();

        // Consultar todas las empresas en paralelo.
        var tasks = empresasAConsultar.Select(emp => BuscarEnEmpresaAsync(emp, rfcNorm, HttpContext.RequestAborted));
        // Example: discovery returns DbA on two servers, DbB and the active database; exclusion
        // drops the active one, grouping keeps the first DbA entry in discovery order, and two
        // databases are searched. Task.WhenAll runs the searches concurrently with the request's
        // abort token and waits for all; null results, from no match or a failed company, are
        // dropped.
        var resultados = (await Task.WhenAll(tasks))
            .Where(r => r != null)
            .Cast<object>()
            .ToList();

        // empresasConsultadas counts databases searched, not matches: two searched with one hit
        // returns 2 and a one-element coincidencias.
        return Ok(new
        {
            success = true,
            rfc = rfcNorm,
            empresasConsultadas = empresasAConsultar.Count,
            coincidencias = resultados
        });
    }

    /// <summary>
    /// Returns the company identity plus prefill fields for the first row matching the RFC in one
    /// database, or null when there is no match or any step fails.
    /// </summary>
    private async Task<object?> BuscarEnEmpresaAsync(EmpresaInfo emp, string rfc, CancellationToken ct)
    {
        try
        {
            // Server and credentials are copied from the active connection string and only the
            // catalog switches to emp.DbName, so emp.DataSource is only echoed back as
            // empresaServidor; the 3-second connect timeout keeps an unreachable database from
            // holding up Task.WhenAll for long.
            var csb = new SqlConnectionStringBuilder(_connectionString)
            {
                InitialCatalog = emp.DbName,
                ConnectTimeout = 3
            };
            using var db = new SqlConnection(csb.ConnectionString);
            // Opening explicitly lets the abort token cancel the connect; a cancellation exception
            // ends in the catch like any other failure.
            await db.OpenAsync(ct);

            // Selección con fallbacks según el schema real
            var mainCols = (await db.QueryAsync<string>(
                "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='orgBusinessEntityMainInfo'"
            )).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Same schema probe as in GetClientesSDK, repeated per database because each company
            // database can differ.
            string selPhone = mainCols.Contains("Phone1") ? "m.Phone1" : "CAST(NULL AS NVARCHAR(50)) AS Phone1";
            string selEmail = mainCols.Contains("Email") ? "m.Email" : "CAST(NULL AS NVARCHAR(200)) AS Email";

            // The WHERE uses ISNULL, so an empty OfficialNumber is compared as empty and does not
            // fall back to BusinessEntityKey, while the returned Rfc column does skip empty
            // strings. LEFT JOINs let an entity match without customer or CFD rows, leaving those
            // fields null, and TOP 1 keeps one match per database.
            string sql = $@"
                    SELECT TOP 1
                        b.BusinessEntityID,
                        b.OfficialName,
                        ISNULL(NULLIF(m.OfficialNumber,''), ISNULL(NULLIF(b.BusinessEntityKey,''), '')) AS Rfc,
                        m.AddressFiscalStreet     AS Calle,
                        m.AddressFiscalExtNumber  AS NumExt,
                        m.AddressFiscalIntNumber  AS NumInt,
                        m.AddressFiscalZipCode    AS CodigoPostal,
                        m.AddressFiscalMunicipality AS Colonia,
                        m.AddressFiscalCity       AS Ciudad,
                        m.AddressFiscalStateProvince AS Estado,
                        {selPhone},
                        {selEmail},
                        cust.CustomerTypeID,
                        cust.ReceptorUsoCFDI,
                        cust.MetodoPago,
                        cust.FormaPago,
                        cust.CurrencyID,
                        cust.CreditLimit,
                        cust.PaymentTermID,
                        cfd.TaxRegime AS RegimenFiscal
                    FROM orgBusinessEntity b WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN orgCustomer cust WITH(NOLOCK) ON cust.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = b.BusinessEntityID
                    WHERE UPPER(LTRIM(RTRIM(ISNULL(m.OfficialNumber, b.BusinessEntityKey)))) = @rfc
                      AND b.DeletedOn IS NULL";
            // @rfc is the normalized value from BuscarPorRfc, passed as a parameter.
            var row = await db.QueryFirstOrDefaultAsync(sql, new { rfc });
            // No match gives null, which the caller filters out.
            if (row == null) return null;

            // Null text columns become empty strings, while customerTypeId stays nullable. The
            // casts run on dynamic values at runtime, so a column of an unexpected type throws
            // and, through the catch, drops this company from the results.
            return new
            {
                empresaNombre = emp.DisplayName ?? emp.DbName,
                empresaDb = emp.DbName,
                empresaServidor = emp.DataSource,
                cliente = new
                {
                    nombreFiscal = (string)row.OfficialName!,
                    rfc = (string)row.Rfc!,
                    calle = (string)(row.Calle ?? ""),
                    numExt = (string)(row.NumExt ?? ""),
                    numInt = (string)(row.NumInt ?? ""),
                    codigoPostal = (string)(row.CodigoPostal ?? ""),
                    colonia = (string)(row.Colonia ?? ""),
                    ciudad = (string)(row.Ciudad ?? ""),
                    estado = (string)(row.Estado ?? ""),
                    telefono = (string)(row.Phone1 ?? ""),
                    correo = (string)(row.Email ?? ""),
                    customerTypeId = (int?)row.CustomerTypeID,
                    receptorUsoCFDI = (string)(row.ReceptorUsoCFDI ?? ""),
                    metodoPago = (string)(row.MetodoPago ?? ""),
                    formaPago = (string)(row.FormaPago ?? ""),
                    regimenFiscal = (string)(row.RegimenFiscal ?? "")
                }
            };
        }
        catch
        {
            // Saltar empresas con error de conexión o esquema diferente — no debe romper la búsqueda
            return null;
        }
    }

    /// <summary>
    /// Body for ValidarRfc; only Rfc is read.
    /// </summary>
    public class ValidarRfcRequest
    {
        public string? Rfc { get; set; }
    }

    /// <summary>
    /// Bloquea un cliente: marca orgCustomer.BlackListStatusID = 1.
    /// </summary>
    [NonAction]
    [HttpPost("clientes-sdk/bloquear")]
    public async Task<IActionResult> BloquearCliente([FromBody] BloqueoClienteRequest req)
    {
        // A missing body or a non-positive id is rejected before any database work.
        if (req == null || req.BusinessEntityID <= 0)
            return BadRequest(new { success = false, message = "BusinessEntityID requerido." });
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Defensivo: verificar que orgCustomer tenga la columna BlackListStatusID.
            var occColsBq = (await db.QueryAsync<string>(
                "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='orgCustomer'"
            )).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Checked on each call because only some schemas have the column; without it the
            // method answers 400 rather than letting the UPDATE fail.
            if (!occColsBq.Contains("BlackListStatusID"))
                return BadRequest(new { success = false, message = "Esta versión de BriteVex no soporta BlackListStatusID." });

            // Sets 1 on every orgCustomer row of the entity, and affected counts those rows;
            // GetClientesSDK then reports EstaBloqueado = 1.
            int affected = await db.ExecuteAsync(
                "UPDATE orgCustomer SET BlackListStatusID = 1 WHERE BusinessEntityID = @id",
                new { id = req.BusinessEntityID });
            // Zero rows means the entity has no orgCustomer row, which is answered with 404.
            if (affected == 0)
                return NotFound(new { success = false, message = "Cliente no encontrado en orgCustomer." });

            // Log local para auditoría
            try
            {
                // The audit insert runs after the update in its own try, so a failed insert leaves
                // the lock in place and the reply still reports success; Usuario falls back to
                // sistema and Motivo to a fixed text when absent.
                await db.ExecuteAsync(
                    "INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, 'CLIENTE_BLOQUEADO', @d)",
                    new { u = User?.Identity?.Name ?? "sistema", d = $"Cliente BusinessEntityID={req.BusinessEntityID} bloqueado. Motivo: {req.Motivo ?? "(sin motivo)"}" });
            }
            catch { /* tabla puede no existir */ }

            return Ok(new { success = true, message = "Cliente bloqueado correctamente." });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Desbloquea un cliente: BlackListStatusID = 0.
    /// </summary>
    [NonAction]
    [HttpPost("clientes-sdk/desbloquear")]
    public async Task<IActionResult> DesbloquearCliente([FromBody] BloqueoClienteRequest req)
    {
        // Same input check as BloquearCliente.
        if (req == null || req.BusinessEntityID <= 0)
            return BadRequest(new { success = false, message = "BusinessEntityID requerido." });
        try
        {
            using var db = new SqlConnection(_connectionString);
            var occColsBq = (await db.QueryAsync<string>(
                "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='orgCustomer'"
            )).ToHashSet(StringComparer.OrdinalIgnoreCase);
            // Same column check as BloquearCliente, with the same 400 when BlackListStatusID is
            // absent.
            if (!occColsBq.Contains("BlackListStatusID"))
                return BadRequest(new { success = false, message = "Esta versión de BriteVex no soporta BlackListStatusID." });

            // Writing 0 clears only the blacklist part of EstaBloqueado; a customer whose
            // DeletedOn is set still shows as blocked in GetClientesSDK.
            int affected = await db.ExecuteAsync(
                "UPDATE orgCustomer SET BlackListStatusID = 0 WHERE BusinessEntityID = @id",
                new { id = req.BusinessEntityID });
            if (affected == 0)
                return NotFound(new { success = false, message = "Cliente no encontrado." });

            try
            {
                // Same best-effort audit as BloquearCliente, with action CLIENTE_DESBLOQUEADO; an
                // insert error is ignored.
                await db.ExecuteAsync(
                    "INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, 'CLIENTE_DESBLOQUEADO', @d)",
                    new { u = User?.Identity?.Name ?? "sistema", d = $"Cliente BusinessEntityID={req.BusinessEntityID} desbloqueado. Motivo: {req.Motivo ?? "(sin motivo)"}" });
            }
            catch { }

            return Ok(new { success = true, message = "Cliente desbloqueado correctamente." });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Recalcula el tipo de persona en orgBusinessEntity.BusinessEntityTypeID
    /// basado en la longitud del RFC: 13 → PF (2), 12 → PM (1).
    /// Útil para corregir datos antiguos importados de SAT/otros sistemas.
    /// Solo Admin/SuperAdmin.
    /// </summary>
    [NonAction]
    [HttpPost("clientes-sdk/recalcular-tipo-persona")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> RecalcularTipoPersona([FromQuery] bool dryRun = true)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Candidates are non-deleted entities with IsOwned = 0 that have a customer row; Rfc
            // takes a non-empty OfficialNumber, else BusinessEntityKey, which may be null.
            var candidatos = await db.QueryAsync(@"
                    SELECT b.BusinessEntityID,
                           b.OfficialName,
                           b.BusinessEntityTypeID AS TipoActual,
                           ISNULL(NULLIF(m.OfficialNumber,''), b.BusinessEntityKey) AS Rfc
                    FROM orgBusinessEntity b WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
                    INNER JOIN orgCustomer c WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
                    WHERE b.DeletedOn IS NULL AND b.IsOwned = 0");

            var inconsistencias = new List<object>();
            int corregidos = 0;
            foreach (var c in candidatos)
            {
                // Trims, upper-cases and removes spaces and hyphens: ' abcd-010101-ab1 ' becomes
                // 'ABCD010101AB1', 13 characters, so type 2 is expected.
                string rfc = ((string?)c.Rfc ?? "").Trim().ToUpperInvariant().Replace(" ", "").Replace("-", "");
                // An RFC that is not 12 or 13 characters long after normalization is skipped and
                // not reported.
                if (rfc.Length != 12 && rfc.Length != 13) continue;
                // A null current type counts as 1, so such a row is reported only when its RFC has
                // 13 characters.
                int tipoActual = (int?)c.TipoActual ?? 1;
                int tipoCorrecto = rfc.Length == 13 ? 2 : 1; // 2=Física, 1=Moral
                if (tipoActual != tipoCorrecto)
                {
                    inconsistencias.Add(new
                    {
                        businessEntityId = (long)c.BusinessEntityID!,
                        officialName = (string?)c.OfficialName,
                        rfc,
                        tipoActual,
                        tipoCorregido = tipoCorrecto,
                        accion = tipoCorrecto == 2 ? "Era Moral, debe ser Persona Física" : "Era Persona Física, debe ser Moral"
                    });

                    // With dryRun (the default) nothing is written; otherwise each mismatch is
                    // updated at once, with both type columns set to the same value, one statement
                    // per row and no transaction, so rows updated before an exception stay
                    // updated.
                    if (!dryRun)
                    {
                        await db.ExecuteAsync(
                            "UPDATE orgBusinessEntity SET BusinessEntityTypeID = @t, BusinessEntityCompanyTypeID = @t WHERE BusinessEntityID = @id",
                            new { t = tipoCorrecto, id = (long)c.BusinessEntityID! });
                        corregidos++;
                    }
                }
            }

            // totalRevisados counts every candidate, those skipped for length included; corregidos
            // stays 0 in a dry run while inconsistencias still counts the mismatches.
            return Ok(new
            {
                success = true,
                dryRun,
                totalRevisados = candidatos.Count(),
                inconsistencias = inconsistencias.Count,
                corregidos,
                detalle = inconsistencias
            });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    /// <summary>
    /// Body for lock and unlock; Motivo only ends up in the audit text.
    /// </summary>
    public class BloqueoClienteRequest
    {
        public int BusinessEntityID { get; set; }
        public string? Motivo { get; set; }
    }

    [NonAction]
    [HttpPost("empresas-sdk/guardar")]
    public async Task<IActionResult> GuardarEmpresaSDK([FromBody] System.Text.Json.JsonElement data)
    {
        try
        {
            // Same relay as GuardarProveedorSDK, posting to sdk/empresas.
            var client = _bridgeFactory.Create();
            var content = new StringContent(data.GetRawText(), System.Text.Encoding.UTF8, "application/json");
            var response = await client.PostAsync("sdk/empresas", content);
            var responseString = await response.Content.ReadAsStringAsync();

            if (response.IsSuccessStatusCode)
            {
                return Content(responseString, "application/json");
            }
            else
            {
                return BadRequest(new { success = false, message = "Error en Bridge SDK: " + responseString });
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }
    /// <summary>
    /// Generar Documento de Venta (Factura borrador) en BriteVex basado en Cotización CRM.
    /// </summary>
    [HttpPost("crm/cotizacion/{idCotizacion}/facturar")]
    public async Task<IActionResult> FacturarCotizacionSdk(int idCotizacion)
    {
        try
        {
            // One connection serves the header and line queries and, after a successful bridge
            // call, the two status updates.
            using var db = new SqlConnection(_connectionString);
            
            // Obtener cabecera de cotización y prospecto
            var cotiz = await db.QueryFirstOrDefaultAsync(@"
                    SELECT c.IdCotizacion, c.FolioWeb, p.IdProspecto, p.BusinessEntityID, p.Nombre, p.RFC, p.CodigoPostal, p.Correo
                    FROM CRM_Cotizaciones c
                    INNER JOIN CRM_Prospectos p ON c.IdProspecto = p.IdProspecto
                    WHERE c.IdCotizacion = @idCotizacion", new { idCotizacion });

            // The quotation is read with its prospect through an INNER JOIN, so a quotation whose
            // prospect row is missing is also reported as not found.
            if (cotiz == null) return BadRequest(new { success = false, message = "Cotización no encontrada." });
            // The prospect must already be linked to an entity; null or 0 stops here before any
            // bridge call.
            if (cotiz.BusinessEntityID == null || cotiz.BusinessEntityID == 0) return BadRequest(new { success = false, message = "El prospecto debe convertirse a Cliente BriteVex primero." });

            // Obtener partidas
            var partidas = await db.QueryAsync(@"
                    SELECT CodigoProducto, Descripcion, Cantidad, PrecioUnitario
                    FROM CRM_Cotizaciones_Partidas
                    WHERE IdCotizacion = @idCotizacion", new { idCotizacion });

            // An empty line list is rejected. The payload built next fills an empty RFC or postal
            // code with fixed literals, sends usoCFDI and metodoPago as fixed codes, and gives
            // each line the same tax percentage.
            if (!partidas.Any()) return BadRequest(new { success = false, message = "La cotización no tiene partidas." });

            // Construir request para Bridge SDK
            var reqPayload = new
            {
                folio = cotiz.FolioWeb,
                rfc = string.IsNullOrEmpty(cotiz.RFC) ? "XAXX010101000" : cotiz.RFC,
                nombre = cotiz.Nombre,
                usoCFDI = "616",
                metodoPago = "S01",
                codigoPostal = string.IsNullOrEmpty(cotiz.CodigoPostal) ? "00000" : cotiz.CodigoPostal,
                email = string.IsNullOrEmpty(cotiz.Correo) ? "" : cotiz.Correo,
                partidas = partidas.Select(d => new
                {
                    codigo = d.CodigoProducto,
                    descripcion = d.Descripcion,
                    cantidad = d.Cantidad,
                    precio = d.PrecioUnitario,
                    impuestoPct = 16.0 // Hardcoded polivalente for MVP
                })
            };

            // Unlike the relay saves, this client is disposed when the method ends.
            using var client = _bridgeFactory.Create();
            // Serialized with System.Text.Json defaults, so property names keep the casing written
            // in the anonymous objects, such as usoCFDI.
            var jsonPayload = System.Text.Json.JsonSerializer.Serialize(reqPayload);
            var httpContent = new StringContent(jsonPayload, System.Text.Encoding.UTF8, "application/json");
            var response = await client.PostAsync("sdk/ventas/facturar", httpContent);
            var responseString = await response.Content.ReadAsStringAsync();

            // Only a success status moves the CRM records on.
            if (response.IsSuccessStatusCode)
            {
                // A success reply must be JSON with a folio property: GetProperty throws if it is
                // absent, the catch returns 500 and neither status update runs; a folio of JSON
                // null becomes DOC-001.
                using var doc = System.Text.Json.JsonDocument.Parse(responseString);
                var folioSap = doc.RootElement.GetProperty("folio").GetString() ?? "DOC-001";

                // Actualizar cotización a ACEPTADA
                await db.ExecuteAsync("UPDATE CRM_Cotizaciones SET Estatus = 'ACEPTADA' WHERE IdCotizacion = @id", new { id = idCotizacion });
                // The status updates run only after the bridge accepted the invoice, as two
                // separate statements: the quotation becomes ACEPTADA first, then the prospect
                // CERRADO.
                await db.ExecuteAsync("UPDATE CRM_Prospectos SET Estatus = 'CERRADO' WHERE IdProspecto = @id", new { id = cotiz.IdProspecto });

                return Ok(new { success = true, folio = folioSap });
            }
            // A non-success bridge reply leaves both CRM rows untouched and returns the bridge
            // text under details.
            return BadRequest(new { success = false, message = "Error en SDK Bridge", details = responseString });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { success = false, message = ex.Message });
        }
    }

    [NonAction]
    [HttpPost("clientes-sdk/procesar-csf")]
    public async Task<IActionResult> ProcesarCSF(IFormFile file)
    {
        // A null or zero-length upload is rejected before anything touches disk.
        if (file == null || file.Length == 0)
            return BadRequest(new { success = false, message = "No se proporcionó ningún archivo." });

        try
        {
            // PdfPig opens the document from a path here, so the upload is first copied to a
            // uniquely named temp file; the FileStream is closed by its using block before the PDF
            // is opened.
            string tempPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() + ".pdf");
            using (var stream = new System.IO.FileStream(tempPath, System.IO.FileMode.Create))
            {
                await file.CopyToAsync(stream);
            }

            // Every field starts empty, so anything not found is returned as an empty string,
            // never null.
            string rfc = "";
            string nom = "";
            string cp = "";
            string regimen = "";
            string CalleStr = "";
            string NumExtStr = "";
            string NumIntStr = "";
            string ColoniaStr = "";
            string CiudadStr = "";
            string EstadoStr = "";

            using (var doc = UglyToad.PdfPig.PdfDocument.Open(tempPath))
            {
                var sb = new System.Text.StringBuilder();
                // Diccionario: tokens reales del PDF, útil para separar palabras pegadas en MAYÚSCULAS
                // (caso común de CSF generados con ciertas fuentes que pierden los espacios de wordbreak).
                var diccionario = new System.Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);
                // Each page adds two things: its text, for the regex matching, and its own words,
                // for the dictionary used later to split glued tokens.
                foreach (var page in doc.GetPages())
                {
                    sb.Append(page.Text);
                    // The space between pages keeps the last word of one page from fusing with the
                    // first word of the next.
                    sb.Append(' ');
                    // Word extraction has its own try, so a page whose words cannot be read still
                    // contributes its text.
                    try
                    {
                        // Extraer tokens del PDF (palabras) ignorando números/símbolos pesados
                        foreach (var w in page.GetWords())
                        {
                            // TrimEnd strips trailing punctuation only; a token still holding
                            // other symbols, such as a hyphen or slash, fails the letter-and-digit
                            // pattern and is left out, and kept words are stored upper-cased.
                            string word = (w.Text ?? "").Trim();
                            // Limpiar puntuación pegada al final/inicio
                            word = word.TrimEnd(new[] { '.', ',', ':', ';', ')', '(' });
                            if (word.Length < 1) continue;
                            if (System.Text.RegularExpressions.Regex.IsMatch(word, @"^[A-ZÁÉÍÓÚÑa-záéíóúñ0-9]+$"))
                                diccionario.Add(word.ToUpperInvariant());
                        }
                    }
                    catch { }
                    // Stopwords agregadas manualmente como contexto siempre útil
                    foreach (var extra in new[] { "Y", "A", "O", "E", "U", "DE", "DEL", "LA", "LAS", "LOS", "EN" })
                        diccionario.Add(extra);
                }

                // Every whitespace run, line breaks included, collapses to one space, which is why
                // the patterns below use \s* between label words and . where an accented letter
                // may be broken.
                var fullText = System.Text.RegularExpressions.Regex.Replace(sb.ToString(), @"\s+", " ");
                
                // The capture is 3 or 4 letters, 6 digits and 3 alphanumerics, so 12 or 13
                // characters; IgnoreCase also admits lowercase, hence ToUpper. Example: 'RFC:
                // abc010203xy9' gives ABC010203XY9, 12 characters.
                var rfcMatch = System.Text.RegularExpressions.Regex.Match(fullText, @"(?:R\.?F\.?C\.?|RFC)\s*:?\s*([A-ZÑ&]{3,4}\d{6}[A-Z0-9]{3})", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                if (rfcMatch.Success) rfc = rfcMatch.Groups[1].Value.ToUpper();

                // Nombre o Razón Social (robusto PF/PM, multi-línea, espacios intermedios)
                var nomMatch = System.Text.RegularExpressions.Regex.Match(fullText, @"(?:Denominaci.?n\s*/?\s*Raz.?n\s*Social|denominaci.?n\s+o\s+raz.?n\s+social)\s*:?\s*([A-Z0-9\s\.,&]+?)(?:R.?gimen|Nombre|C.?digo|Registro|idCIF|CURP|Fecha|Estatus)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                // The name is captured lazily up to the first following label such as Régimen,
                // CURP or Fecha; the capture class admits letters, digits, whitespace, dots,
                // commas and ampersands.
                if (nomMatch.Success)
                {
                    // After collapsing whitespace, a single token longer than 8 characters is
                    // treated as glued words and split with the page dictionary.
                    nom = nomMatch.Groups[1].Value.Trim();
                    nom = System.Text.RegularExpressions.Regex.Replace(nom, @"\s+", " ").Trim();
                    // Si el match devolvió texto pegado sin espaciado (caso observado en CSF respetando layout),
                    // usar el diccionario de palabras del PDF para separarlo.
                    if (!nom.Contains(" ") && nom.Length > 8)
                        nom = SepararConDiccionario(nom, diccionario);
                }

                // Fallback for documents laid out with Nombre (s), Primer Apellido and Segundo
                // Apellido labels; each part is captured lazily up to the next label.
                if (string.IsNullOrWhiteSpace(nom))
                {
                    // PF: campos separados por etiqueta" :" o" :"
                    var pfNom  = System.Text.RegularExpressions.Regex.Match(fullText, @"Nombre\s*\(s\)\s*:\s*([A-ZÁÉÍÓÚÑ\s]+?)(?:Primer\s*Apellido)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    var pfAp1  = System.Text.RegularExpressions.Regex.Match(fullText, @"Primer\s*Apellido\s*:\s*([A-ZÁÉÍÓÚÑ\s]+?)(?:Segundo\s*Apellido)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    var pfAp2  = System.Text.RegularExpressions.Regex.Match(fullText, @"Segundo\s*Apellido\s*:\s*([A-ZÁÉÍÓÚÑ\s]+?)(?:Fecha|CURP|R\.?F\.?C|Nombre|Código|idCIF|inicio)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    // A part that is not found contributes an empty string.
                    string pfNomTxt = pfNom.Success ? pfNom.Groups[1].Value.Trim() : "";
                    string pfAp1Txt = pfAp1.Success ? pfAp1.Groups[1].Value.Trim() : "";
                    string pfAp2Txt = pfAp2.Success ? pfAp2.Groups[1].Value.Trim() : "";

                    // Si el nombre viene pegado sin espacios, el SAT respeta el layout — separar con diccionario robusto
                    if (!string.IsNullOrWhiteSpace(pfNomTxt) && !pfNomTxt.Contains(" "))
                    {
                        // Only the given-name part is split, and with the fixed name list rather
                        // than the page dictionary: MARIAELENA becomes MARIA ELENA.
                        pfNomTxt = InsertSpacesInUppercaseName(pfNomTxt);
                    }

                    // The name is built only when the given name was found; surnames alone are not
                    // used, and gaps left by missing surnames are collapsed.
                    if (!string.IsNullOrWhiteSpace(pfNomTxt))
                    {
                        nom = $"{pfNomTxt} {pfAp1Txt} {pfAp2Txt}".Trim();
                        nom = System.Text.RegularExpressions.Regex.Replace(nom, @"\s+", " ");
                    }
                }

                // CP (XXXXX)
                var cpMatch = System.Text.RegularExpressions.Regex.Match(fullText, @"C[\wó]digo\s*Postal\s*:?\s*(\d{5})", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                // Only five digits directly after the Código Postal label and an optional colon
                // count here; a later fallback reads the cp segment of the address labels.
                if (cpMatch.Success) cp = cpMatch.Groups[1].Value;

                // === DETECCIÓN ROBUSTA DEL RÉGIMEN ===
                // El PDF del SAT pone el régimen en una tabla con texto posiblemente roto/incompleto.
                // Estrategia multicapa: contains → código (XXX-Nombre) → heurística PF/PM

                // 1) Buscar el nombre del régimen (con tolerancia a texto roto)
                if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*de\s*(las\s*)?Personas\s*F.?sicas\s*con\s*Actividades?\s*Empresariales?\s*y\s*Profesionales", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "612";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*de\s*Incorporaci.?n\s*Fiscal", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "621";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*General\s*de\s*Ley\s*Personas\s*Morales", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "601";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*de\s*Sueldos\s*y\s*Salarios", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "605";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*de\s*Arrendamiento", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "606";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"Simplificado\s*de\s*Confianza", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "626";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"Personas?\s*Morales?\s*con\s*Fines?\s*no\s*Lucrativos", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "603";
                else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"R.?gimen\s*de\s*Actividades?\s*Agr.?colas?,?\s*Ganaderas?,?\s*Silv.?colas?\s*y\s*Pesqueras?", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    regimen = "622";

                // 2) Si no detectó por nombre, buscar el CÓDIGO del régimen en formato "XXX - Nombre" o "XXX: Nombre"
                if (string.IsNullOrEmpty(regimen))
                {
                    // The first layer above tests whole regime names in a fixed order and the
                    // first match wins. This second layer takes the first number from 600 to 629
                    // followed by a dash, en dash or colon and then a character that is neither
                    // digit nor dot: '605: Sueldos' yields 605.
                    var regCodeMatch = System.Text.RegularExpressions.Regex.Match(fullText, @"\b(6[0-2]\d)\s*[-–:]\s*[^.0-9]", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    if (regCodeMatch.Success) regimen = regCodeMatch.Groups[1].Value;
                }

                // 3) Si todavía no, buscar por palabras clave en cualquier parte (no necesariamente el nombre exacto del régimen)
                if (string.IsNullOrEmpty(regimen))
                {
                    // Third layer: four of the name searches again, with shorter phrases that lack
                    // the Régimen prefix; the first match still wins.
                    if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"Actividades?\s*Empresariales?\s*y\s*Profesionales", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        regimen = "612";
                    else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"Incorporaci.?n\s*Fiscal", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        regimen = "621";
                    else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"General\s*de\s*Ley\s*Personas\s*Morales", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        regimen = "601";
                    else if (System.Text.RegularExpressions.Regex.IsMatch(fullText, @"Fines\s*no\s*Lucrativos", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        regimen = "603";
                }

                // 4) Heurística final: PF/PM por longitud del RFC → 612 PF / 601 PM
                if (string.IsNullOrEmpty(regimen))
                {
                    // Last resort by RFC length: 13 characters give 612, 12 give 601, and an RFC
                    // that was not found leaves regimen empty.
                    bool esPersonaFisica = rfc.ToUpperInvariant().Trim().Length == 13;
                    bool esPersonaMoral  = rfc.ToUpperInvariant().Trim().Length == 12;
                    if (esPersonaFisica) regimen = "612";
                    else if (esPersonaMoral) regimen = "601";
                }

                // ============ EXTRACCIÓN + SEPARACIÓN DE TOKENS ============
                // Estrategia: extraer el texto crudo y luego ANTEPONER espacios cuando aparecen sin separación
                // (case típico: "TORREESTE105" → "TORRE ESTE 105"). Esto sigue el principio "el PDF manda".
                var bruto = new System.Collections.Generic.Dictionary<string, string>();
                // Only calle, numExt, numInt, colonia, ciudad, mun, estado and cp are read later;
                // the other labels exist so that they end the preceding field's segment.
                var labels = new System.Collections.Generic.Dictionary<string, string>
                {
                    ["cp"]      = @"C.?digo\s*Postal",
                    ["calle"]   = @"Nombre\s*de\s*Vialidad",
                    ["tipoVia"] = @"Tipo\s*de\s*Vialidad",
                    ["numExt"]  = @"N.?mero\s*Exterior",
                    ["numInt"]  = @"N.?mero\s*Interior",
                    ["colonia"] = @"Nombre\s*de\s*la\s*Colonia",
                    ["ciudad"]  = @"Nombre\s*de\s*la\s*Localidad",
                    ["mun"]     = @"Nombre\s*del\s*Municipio(?:\s*o\s*Demarcaci.?n\s*Territorial)?",
                    ["estado"]  = @"Nombre\s*de\s*la\s*Entidad\s*Federativa",
                    ["entre"]   = @"Entre\s*Calle",
                    ["yCalle"]  = @"Y\s*Calle",
                    ["actEcon"] = @"Actividades?\s*Econ.?micas",
                    ["regs"]    = @"Reg.?menes",
                    ["pag"]     = @"P.?gina"
                };

                // All occurrences of all labels are collected with their spans and sorted by
                // position, cutting the text into label and value segments.
                var keyPositions = new List<(string key, int start, int end)>();
                foreach (var L in labels)
                {
                    foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(fullText, L.Value, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        keyPositions.Add((L.Key, m.Index, m.Index + m.Length));
                }
                keyPositions = keyPositions.OrderBy(t => t.start).ToList();
                for (int i = 0; i < keyPositions.Count; i++)
                {
                    int end = keyPositions[i].end;
                    int next = (i + 1 < keyPositions.Count) ? keyPositions[i + 1].start : fullText.Length;
                    // A label that overlaps or touches the next one has no value and is skipped.
                    if (next <= end) continue;
                    // The segment runs from the end of this label to the start of the next, minus
                    // a leading colon. Example: 'Nombre de Vialidad: AV CENTRAL Número Exterior:
                    // 12' gives calle 'AV CENTRAL' and numExt '12'.
                    string segment = fullText.Substring(end, next - end).Trim();
                    segment = System.Text.RegularExpressions.Regex.Replace(segment, @"^\s*:\s*", "").Trim();
                    segment = System.Text.RegularExpressions.Regex.Replace(segment, @"\s+", " ");
                    // Only the first occurrence of each label is kept, so the same label repeated
                    // later, for instance on another page, does not overwrite it.
                    if (!bruto.ContainsKey(keyPositions[i].key)) bruto[keyPositions[i].key] = segment;
                }

                CalleStr    = bruto.GetValueOrDefault("calle", "");
                NumExtStr   = bruto.GetValueOrDefault("numExt", "");
                NumIntStr   = bruto.GetValueOrDefault("numInt", "");
                ColoniaStr  = bruto.GetValueOrDefault("colonia", "");
                CiudadStr   = bruto.GetValueOrDefault("ciudad", "");
                // An empty locality falls back to the municipality segment.
                if (string.IsNullOrWhiteSpace(CiudadStr))
                    CiudadStr = bruto.GetValueOrDefault("mun", "");
                EstadoStr   = bruto.GetValueOrDefault("estado", "");
                // If the direct regex found no postal code, the first five digits inside the cp
                // segment are used.
                if (string.IsNullOrWhiteSpace(cp))
                {
                    var m = System.Text.RegularExpressions.Regex.Match(bruto.GetValueOrDefault("cp", ""), @"\d{5}");
                    if (m.Success) cp = m.Value;
                }

                // Aplicar separación basada en diccionario (ej. "TORREESTE" → "TORRE ESTE")
                // Política "PDF eje": la extracción es la fuente de verdad. La separación solo corrige pegado
                // mediante un diccionario propio (no inventa texto).
                if (!string.IsNullOrWhiteSpace(ColoniaStr) && !ColoniaStr.Contains(" ") && ColoniaStr.Length > 8)
                {
                    // Glued values over 8 characters are split with the page dictionary first; if
                    // that yields no space, the fixed name list, which also holds address words
                    // such as LOMAS or VALLE, is tried.
                    string separada = SepararConDiccionario(ColoniaStr, diccionario);
                    ColoniaStr = separada.Contains(" ") ? separada : InsertSpacesInUppercaseName(ColoniaStr);
                }
                if (!string.IsNullOrWhiteSpace(CalleStr) && !CalleStr.Contains(" ") && CalleStr.Length > 8)
                {
                    string separada = SepararConDiccionario(CalleStr, diccionario);
                    CalleStr = separada.Contains(" ") ? separada : InsertSpacesInUppercaseName(CalleStr);
                }
            }

            // Deletion comes after the using block has disposed the PdfPig document, so the file
            // is no longer held open.
            if (System.IO.File.Exists(tempPath))
                System.IO.File.Delete(tempPath);

            var rfcVal = (rfc ?? "").Trim().ToUpperInvariant();
            // 13 characters give PF, 12 give PM, and anything else, no RFC included, gives ?.
            string tipoPersona = rfcVal.Length == 13 ? "PF" : (rfcVal.Length == 12 ? "PM" : "?");
            return Ok(new {
                success = true,
                rfc = rfcVal,
                nombreFiscal = nom,
                codigoPostal = cp,
                regimenFiscal = regimen,
                tipoPersona,
                calle = CalleStr,
                numExt = NumExtStr,
                numInt = NumIntStr,
                colonia = ColoniaStr,
                ciudad = CiudadStr,
                estado = EstadoStr
            });
        }
        catch(Exception ex)
        {
            // PdfPig and regex errors become a 500 with a prefixed message.
            return StatusCode(500, new { success = false, message = "Error al procesar PDF: " + ex.Message });
        }
    }

    /// <summary>
    /// Separa un token pegado en MAYÚSCULAS usando el diccionario de palabras del PDF.
    /// Ejemplo: "TORREESTE" + {TORRE, ESTE} → "TORRE ESTE".
    /// Política "PDF eje": solo separa con tokens reales del PDF — no inventa texto.
    /// </summary>
    static string SepararConDiccionario(string pegado, HashSet<string> diccionario)
    {
        // Blank input or an empty dictionary returns the input unchanged.
        if (string.IsNullOrWhiteSpace(pegado) || diccionario == null || diccionario.Count == 0)
            return pegado;

        // Si ya tiene espacios, separar tokens recursivamente
        if (pegado.Contains(" "))
        {
            // A spaced string is split on single spaces, each token is processed on its own, and
            // the pieces are rejoined with single spaces.
            var tokens = pegado.Split(' ');
            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < tokens.Length; i++)
            {
                if (i > 0) sb.Append(' ');
                sb.Append(SepararConDiccionario(tokens[i], diccionario));
            }
            return sb.ToString();
        }

        // No tiene espacios: intentar encontrar palabras conocidas al inicio del string
        var t = pegado.Trim().ToUpperInvariant();
        // A token under 2 characters is returned unchanged.
        if (t.Length < 2) return pegado;

        // Longest prefix first, at most 25 characters: with LOMAS and VERDES known, LOMASVERDES
        // tries lengths 11 down to 5, matches LOMAS, then recurses on VERDES, which matches whole,
        // giving LOMAS VERDES. The one-letter stopwords A, Y, O, E and U are in the dictionary, so
        // a prefix can match at a single letter.
        for (int endPos = Math.Min(t.Length, 25); endPos >= 1; endPos--)
        {
            var prefix = t.Substring(0, endPos);
            if (diccionario.Contains(prefix))
            {
                var rest = t.Substring(endPos);
                if (rest.Length == 0) return prefix;
                var restSeparado = SepararConDiccionario(rest, diccionario);
                // If the rest cannot be split, the recursion returns it unchanged, so the result
                // is the matched prefix plus the upper-cased remainder.
                return prefix + " " + restSeparado;
            }
        }

        // No known prefix: the original text comes back with its original casing.
        return pegado;
    }

    /// <summary>
    /// Extrae un campo del texto de la CSF. delimitado por las etiquetas siguientes
    /// (no asume espacios entre palabras, porque el SAT respeta el layout espacial y los genera pegados).
    /// </summary>
    static string ExtractCSFField(string text, string labelRegex)
    {
        // Blank text or no match gives an empty string.
        if (string.IsNullOrWhiteSpace(text)) return "";
        // Lista de etiquetas siguientes posibles como lookahead
        var stopper = @"(?:C[\wó]digo\s*Postal|Nombre\s*de\s*Vialidad|Tipo\s*de\s*Vialidad|N[\wú]mero\s*Exterior|N[\wú]mero\s*Interior|Nombre\s*de\s*la\s*Colonia|Nombre\s*de\s*la\s*Localidad|Nombre\s*del\s*Municipio|Nombre\s*de\s*la\s*Entidad\s*Federativa|Entre\s*Calle|Y\s*Calle|Datos\s*del\s*domicilio|Actividades?\s*Econ[\wó]micas|Reg[\wí]menes|Obligaciones|P[\wá]gina|$)";
        // labelRegex is inserted as a pattern, not escaped; the value is captured lazily up to the
        // first known following label or the end of text, and Singleline lets it cross line
        // breaks. Example: 'Número Exterior: 105 Número Interior: 2' with a Número Exterior
        // pattern gives 105.
        var rx = new System.Text.RegularExpressions.Regex(
            labelRegex + @"\s*:?\s*(.+?)(?=" + stopper + ")",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
        var m = rx.Match(text);
        if (!m.Success) return "";
        var v = m.Groups[1].Value.Trim();
        // Limpiar espacios múltiples
        return System.Text.RegularExpressions.Regex.Replace(v, @"\s+", " ").Trim();
    }

    /// <summary>
    /// Inserta espacios en un string en MAYÚSCULAS que parece ser una concatenación de
    /// nombre + apellido(s) sin separador.
    /// Usa una lista de nombres mexicanos comunes para encontrar los puntos de corte.
    /// </summary>
    static string InsertSpacesInUppercaseName(string input)
    {
        // Inputs shorter than 4 characters are returned as they are.
        if (string.IsNullOrWhiteSpace(input) || input.Length < 4) return input;
        // Lista de primeros nombres mexicanos comunes en mayúsculas
        var nombresComunes = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            // Hombres
            "JULIO","ALBERTO","JOSE","MARIA","JUAN","CARLOS","LUIS","PEDRO","MIGUEL","ANGEL",
            "GUADALUPE","FRANCISCO","ANTONIO","JORGE","ARTURO","FERNANDO","EDUARDO","DAVID",
            "ALEJANDRO","RAFAEL","DANIEL","SERGIO","ENRIQUE","MANUEL","RICARDO","ROBERTO","RAUL",
            "ALFREDO","VICTOR","HUGO","CESAR","ARMANDO","GABRIEL","GERARDO","IVAN","JESUS","JAVIER",
            "OSCAR","HECTOR","ANDRES","MARCOS","PABLO","MARTIN","RAMON","ADRIAN","ERNESTO","SALVADOR",
            "GUSTAVO","IGNACIO","MARIO","JAIME","RODRIGO","JUVENAL","HOMERO","RUBEN","DIEGO","JOAQUIN",
            "LEONARDO","BENITO","BENJAMIN","EMILIO","FELIPE","FIDEL","GREGORIO","HILARIO","HIPOLITO",
            "ISMAEL","LEONEL","LORENZO","LUCIANO","MAURICIO","NICOLAS","NORBERTO","OMAR","OTILIO",
            "PAUL","PORFIRIO","RIGOBERTO","ROGELIO","ROMAN","SANTIAGO","SAUL","SERAFIN","SIMON",
            "TOMAS","ULISES","VALERIANO","VICENTE","WILBERTO","XAVIER","ZACARIAS","NESTOR",
            "ALEX","BRIAN","CHRISTIAN","KEVIN","ERICK","ERIK","RONALDO","RICHARD","STEVEN",
            // Mujeres
            "ROSA","ANA","MARTHA","PATRICIA","ELIZABETH","LETICIA","ELENA","CLAUDIA","LAURA","ADRIANA",
            "DIANA","SILVIA","VERONICA","CARMEN","ALICIA","GLORIA","TERESA","SANDRA","NORMA","IRMA",
            "LUZ","ALMA","SOCORRO","YOLANDA","ESTELA","BLANCA","ROCIO","ISABEL","BEATRIZ","CRISTINA",
            "DOLORES","EUGENIA","FELICITAS","FLORA","GABRIELA","HORTENSIA","INES","JOSEFINA","JOSEFA",
            "JUANA","LILIANA","LUCIA","MAGDALENA","MARGARITA","MERCEDES","MONICA","OLGA","PAOLA",
            "RAQUEL","REBECA","REGINA","ROSARIO","SOFIA","SUSANA","VICTORIA","VIRGINIA","XOCHITL",
            "CITLALI","ALEJANDRA","ANGELICA","ANGELES","BERTHA","CECILIA","CONCEPCION","ESPERANZA","EVA",
            "FATIMA","FRIDA","ITZEL","KARINA","MELISSA","NANCY","NATALIA","NAYELI","PAMELA","SAMANTHA",
            "STEPHANIE","TANIA",
            // Palabras comunes en direcciones (para no analizar dentro de calles)
            "DEL","DE","LA","LOS","LAS","SAN","SANTA","SANTO","PARAJES","SOL","MIRADOR","ALAMEDA",
            "VILLA","VILLAS","RESIDENCIAL","BARRIO","FRACCIONAMIENTO","CENTRO","REAL","JARDIN","JARDINES",
            "BOSQUE","BOSQUES","LOMA","LOMAS","MONTE","MONTES","RINCON","CAMPO","CAMPOS","VALLE","COLINA",
            "PRADO","PRADERA","RIVERA","RIBERA","COSTA","PUERTO","PLAYA","NORTE","SUR","ORIENTE","PONIENTE",
            "CENTRAL","INDEPENDENCIA","REVOLUCION","HIDALGO","JUAREZ","ZARAGOZA","MORELOS","REFORMA",
            "ARBOLEDAS","ARBOLES","PINOS","ROBLE","PALMA","PALMAS","CEDRO"
        };

        // Intenta encontrar el primer nombre conocido al inicio y cortar ahí
        for (int len = Math.Min(input.Length - 1, 12); len >= 2; len--)
        {
            // Lengths run from min(length - 1, 12) down to 2, so the longest listed prefix wins
            // and the whole input is never compared with itself: JOSEFINAMARIA matches JOSEFINA
            // before JOSE and becomes JOSEFINA MARIA. Comparison ignores case, and the list is
            // rebuilt on every call, recursive ones included.
            var candidate = input.Substring(0, len);
            if (nombresComunes.Contains(candidate))
            {
                var rest = input.Substring(len);
                // A one-character remainder is appended without a space: ANAS matches ANA and
                // stays ANAS.
                if (rest.Length > 1)
                    return candidate + " " + InsertSpacesInUppercaseName(rest);
                return candidate + rest;
            }
        }
        // No listed prefix: the input comes back unchanged.
        return input;
    }
}
