/*
 * Serves the portal's pages and JSON endpoints for customers, products, contra-recibos and SDK
 * status, behind authentication and mostly under the api/EnlaceComercialPro route. View actions
 * set ViewData and ViewBag menu keys, and many branch on the user's first role claim, sending
 * Cliente and Compras users to client views or refusing them with 403. Data actions open a
 * SqlConnection for each request from the company context's connection string and query it with
 * Dapper. Product stock, product saves and SDK status go to the bridge through HTTP clients from
 * the bridge factory. Contra-recibo endpoints load the record first and then check that a client
 * user's ClienteId claim matches its owner; the print action renders the result through a Scriban
 * HTML template.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text.Json;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Authorization covers every action. The route template gives the prefix that relative action
    /// routes extend, while a template that starts with "/", like the root redirect, ignores it.
    /// </summary>
    [Authorize]
    [Route("api/[controller]")]
    public class EnlaceComercialProController : Controller
    {
        /// <summary>
        /// Source of HTTP clients for the bridge: each bridge action calls Create() for a fresh
        /// client and sets that client's timeout where it needs a shorter one.
        /// </summary>
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly ILogger<EnlaceComercialProController> _logger;
        private readonly string _bridgeUrl;
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read through the company context on every access instead of being copied in the
        /// constructor, so each query uses whichever connection string the context holds at that
        /// moment.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;
        private readonly string _rutaDocumentosXml;

        /// <summary>
        /// Only stores dependencies and reads configuration; no database or HTTP call happens here.
        /// </summary>
        public EnlaceComercialProController(IConfiguration configuration, BridgeHttpClientFactory bridgeFactory, ILogger<EnlaceComercialProController> logger, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _bridgeFactory = bridgeFactory;
            _logger = logger;
            // La ruta base de los XMLs cayó. Usamos la de Documentos.
            _rutaDocumentosXml = configuration.GetValue<string>("Rutas:DocumentosLorlerel") ?? @"C:\Compacw\Empresas\telteVex\Documentos\";
            _bridgeUrl = (configuration["AppSettings:BridgeUrl"] ?? "http://localhost:5001").TrimEnd('/') + "/";
        }
        /// <summary>
        /// Handles the site root because its template starts with "/": an authenticated user goes
        /// to the start page, anyone else to the login page.
        /// </summary>
        [Authorize]
        [HttpGet("/")]
        public IActionResult RedireccionRaiz()
        {
            // ¿Está logueado con la cookie de la nueva App?
            if (User.Identity != null && User.Identity.IsAuthenticated)
            {
                return Redirect("/api/EnlaceComercialPro/inicio");
            }

            return Redirect("/Account/Login");
        }

        /// <summary>
        /// Shows the shared premium page and passes the module name from query parameter m to the
        /// view through ViewBag.RequiredModule; m may be null.
        /// </summary>
        [Authorize]
        [HttpGet("premium-required")]
        public IActionResult PremiumRequired([FromQuery] string? m)
        {
            ViewBag.RequiredModule = m;
            return View("~/Views/Shared/PremiumRequired.cshtml");
        }


        /// <summary>
        /// Cliente and Compras users get the client contra-recibo view, and every other role,
        /// including a user with no role claim, gets the staff view.
        /// </summary>
        [HttpGet("contra-recibos")]
        public IActionResult VistaContraRecibos()
        {
            ViewData["MenuActivo"] = "ContraRecibos";

            // Only the first Role claim is read, so a user who holds several roles is judged by
            // whichever claim comes first; the same pattern repeats in the actions below.
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            if (rol == "Cliente" || rol == "Compras")
            {
                return View("ContraRecibosCliente");
            }
            return View("ContraRecibos");
        }

        /// <summary>
        /// The module filter runs with these two module keys before the action. Both role branches
        /// set the same menu key, and only the staff view gets a title.
        /// </summary>
        [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
        [HttpGet("portal-pedidos")]
        public IActionResult VistaPedidos()
        {
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            if (rol == "Cliente" || rol == "Compras")
            {
                ViewData["MenuActivo"] = "Pedidos";
                return View("PedidosCliente");
            }
            
            ViewData["MenuActivo"] = "Pedidos";
            ViewData["Title"] = "Administración de Pedidos";
            return View("Pedidos");
        }

        [HttpGet("asistente-compra")]
        public IActionResult VistaAsistenteCompra()
        {
            // Cliente and Compras get 403 from Forbid; every other role sees the sales assistant
            // view.
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            if (rol == "Cliente" || rol == "Compras")
            {
                return Forbid();
            }

            ViewData["MenuActivo"] = "AsistenteCompra";
            ViewData["Title"] = "Asistente de Ventas";
            return View("AsistenteCompra");
        }

             [HttpGet("valrovan")]
        public IActionResult VistaValroVan()
        {
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            // Unlike the other role checks here, only Cliente is refused, so Compras users can
            // reach this view.
            if (rol == "Cliente")
            {
                return Forbid();
            }

            ViewData["MenuActivo"] = "ValroVan";
            ViewData["Title"] = "Star Médica — Importar Orden";
            return View("ValroVan");
        }

        /// <summary>
        /// Staff reuse the client order view here. A non-empty prospectoId switches the title to
        /// quotation mode and passes the prospect's id and name to the view, with a default name
        /// when none is given.
        /// </summary>
        [HttpGet("generar-pedido-admin")]
        public IActionResult VistaGenerarPedidoAdmin([FromQuery] string? prospectoId = null, [FromQuery] string? prospectoNombre = null)
        {
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            if (rol == "Cliente" || rol == "Compras")
            {
                return Forbid();
            }

            ViewData["MenuActivo"] = "Pedidos";
            ViewData["Title"] = string.IsNullOrEmpty(prospectoId) ? "Generar Pedido para Cliente" : "Generar Cotización para Prospecto";
            if(!string.IsNullOrEmpty(prospectoId)){
                ViewData["ProspectoId"] = prospectoId;
                ViewData["ProspectoNombre"] = prospectoNombre ?? "Prospecto Seleccionado";
            }
            return View("PedidosCliente");
        }


        [HttpGet("clientes-lista-basica")]
        public async Task<IActionResult> ClientesListaBasica()
        {
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            // Allow-list rather than deny-list: only Admin, Staff and Administrador pass, so any
            // other role, or a missing role claim, gets 403.
            if (rol != "Admin" && rol != "Staff" && rol != "Administrador")
            {
                return Forbid();
            }

            try
            {
                using var db = new SqlConnection(_connectionString);
                
                // Each value is aliased twice under two casings, e.g. BusinessEntityID and
                // businessEntityID. OUTER APPLY picks the oldest non-deleted customer row for each
                // entity, and the WHERE keeps only entities that have one, so entities without a
                // live customer record, or that are deleted themselves, are left out. A null RFC
                // becomes an empty string.
                var listaClientes = await db.QueryAsync<object>(@"
                    SELECT b.BusinessEntityID,
                           b.BusinessEntityID AS businessEntityID,
                           b.OfficialName,
                           b.OfficialName     AS officialName,
                           ISNULL(b.BusinessEntityKey, '')  AS RFC,
                           ISNULL(b.BusinessEntityKey, '')  AS rfc
                    FROM orgBusinessEntity b WITH(NOLOCK)
                    OUTER APPLY (SELECT TOP 1 CustomerID, DeletedOn
                                 FROM orgCustomer oc WITH(NOLOCK)
                                 WHERE oc.BusinessEntityID = b.BusinessEntityID
                                   AND oc.DeletedOn IS NULL
                                 ORDER BY oc.CreatedOn ASC) c
                    WHERE c.CustomerID IS NOT NULL
                      AND b.DeletedOn IS NULL
                    ORDER BY b.OfficialName");

                return Ok(listaClientes);
            }
            catch (Exception ex)
            {
                // Any connection or SQL failure returns 500 with only the exception message.
                return StatusCode(500, new { error = ex.Message });
            }
        }

        /// <summary>
        /// Resumen fiscal COMPLETO de un cliente para mostrar al capturar un pedido.
        /// Permite detectar antes de timbrar problemas comunes:
        ///  - RFC inválido o genérico (XEXX/XAXX)
        ///  - Falta Uso CFDI / Método Pago / Forma Pago
        ///  - Moneda con TC inválido (TimbradV33 cae a 1)
        ///  - Vendedor no asignado
        ///  - Cliente eliminado (DeletedOn)
        /// </summary>
        [HttpGet("cliente-resumen-fiscal/{id:long}")]
        public async Task<IActionResult> ClienteResumenFiscal(long id)
        {
            // Client-side roles cannot read another entity's fiscal summary; they get 403 before
            // any lookup.
            var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
            if (rol == "Cliente" || rol == "Compras")
            {
                return Forbid();
            }

            // Zero and negative ids are rejected before the database is touched.
            if (id <= 0) return BadRequest(new { ok = false, error = "ID inválido." });

            try
            {
                using var db = new SqlConnection(_connectionString);

                // Detectar columna de vendedor (difiere entre versiones)
                var orgCols = (await db.QueryAsync<string>(
                    "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='orgCustomer'"))
                    .ToHashSet(StringComparer.OrdinalIgnoreCase);
                // The sales-rep column is chosen from the columns orgCustomer actually has,
                // matched without regard to case: SalesRepContactID first, then SalesRepID,
                // otherwise a typed NULL so the query still runs and reports no rep. Only these
                // three fixed strings can end up in the SQL.
                string salesRepSql = orgCols.Contains("SalesRepContactID") ? "c.SalesRepContactID" :
                                     orgCols.Contains("SalesRepID")        ? "c.SalesRepID" :
                                     "CAST(NULL AS BIGINT)";

                // Only the sales-rep expression is interpolated, and the id stays a parameter. An
                // entity with no non-deleted customer row still comes back, with null customer and
                // currency fields, which then raise the missing-data alerts below.
                var sql = $@"
                    SELECT TOP 1
                        b.BusinessEntityID,
                        b.OfficialName,
                        b.BusinessEntityKey AS RFC,
                        c.MetodoPago,
                        c.FormaPago,
                        c.ReceptorUsoCFDI AS UsoCFDI,
                        c.CurrencyID,
                        cur.CurrencyKey   AS MonedaCodigo,
                        cur.CurrencyName  AS MonedaNombre,
                        {salesRepSql} AS SalesRepID,
                        ISNULL(c.BlackListStatusID, 0) AS BlackListStatusID,
                        c.DeletedOn,
                        b.DeletedOn AS BeDeletedOn
                    FROM orgBusinessEntity b WITH(NOLOCK)
                    OUTER APPLY (SELECT TOP 1 * FROM orgCustomer oc WITH(NOLOCK)
                                 WHERE oc.BusinessEntityID = b.BusinessEntityID
                                   AND oc.DeletedOn IS NULL
                                 ORDER BY oc.CreatedOn ASC) c
                    LEFT JOIN engCurrency cur WITH(NOLOCK) ON cur.CurrencyID = c.CurrencyID
                    WHERE b.BusinessEntityID = @id";

                // As dynamic, the Dapper row can also be cast to an IDictionary of column name to
                // value, which the helpers below rely on.
                var row = await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { id });
                // Only an unknown BusinessEntityID gives 404; a deleted entity is still returned,
                // with a flag.
                if (row == null) return NotFound(new { ok = false, error = "Cliente no encontrado." });

                // Nombres de campos de Dapper pueden cambiar entre versiones; usamos la forma cruda
                var dict = (IDictionary<string, object>)row;
                // Returns "" when the column is missing or null, so every string read through it
                // is non-null.
                string GetStr(string k) => dict.TryGetValue(k, out var v) && v != null ? v.ToString() ?? "" : "";
                // Parses the value's text, so int, bigint or decimal columns all convert. A
                // missing, null or non-numeric value gives null; e.g. a NULL SalesRepID gives null
                // and later raises the no-rep alert.
                long? GetLong(string k) {
                    if (dict.TryGetValue(k, out var v) && v != null && long.TryParse(v.ToString(), out var l)) return l;
                    return null;
                };

                string rfc = (GetStr("RFC") ?? "").Trim().ToUpperInvariant();
                string metodoPago = GetStr("MetodoPago");
                string formaPago  = GetStr("FormaPago");
                string usoCfdi    = GetStr("UsoCFDI");
                string monedaCode = GetStr("MonedaCodigo");
                string monedaName = GetStr("MonedaNombre");
                // A null CurrencyID becomes 0, which the currency alert treats like no currency.
                long currencyId   = GetLong("CurrencyID") ?? 0;
                long? salesRepId  = GetLong("SalesRepID");
                int blacklist     = (int?)(GetLong("BlackListStatusID")) ?? 0;
                // Both columns are always in the SELECT, so direct indexing finds them; a non-null
                // value in either one marks the client as deleted.
                bool isDeleted    = dict["DeletedOn"] != null || dict["BeDeletedOn"] != null;

                // RFC genérico para público en general
                bool esRfcGenerico = rfc == "XAXX010101000" || rfc == "XEXX010101000";
                // The generic RFCs are checked before length because they are 13 characters as
                // well. For example, "XAXX010101000" gives 616, any other 13-character RFC gives
                // 612, a 12-character one gives 601, and any other length, empty included, keeps
                // the dash and an empty suggestion.
                string rfcTipo = "—";
                string rfcSugerenciaUso = "";
                if (esRfcGenerico) {
                    rfcTipo              = "616";
                    rfcSugerenciaUso = "Sin obligaciones fiscales";
                } else if (rfc.Length == 13) {
                    rfcTipo          = "612";
                    rfcSugerenciaUso = "PF Actividades Empresariales";
                } else if (rfc.Length == 12) {
                    rfcTipo          = "601";
                    rfcSugerenciaUso = "PM General de Ley";
                }

                // Alerts are added in a fixed order. Each carries tipo critico, warning or info,
                // and only critico ones decide the final flag.
                var alertas = new List<object>();
                if (isDeleted) alertas.Add(new { tipo = "critico", msg = "Cliente eliminado en BriteVex (DeletedOn)" });
                if (blacklist > 0) alertas.Add(new { tipo = "critico", msg = $"Cliente BLOQUEADO (BlackListStatusID={blacklist})" });
                if (string.IsNullOrWhiteSpace(usoCfdi)) alertas.Add(new { tipo = "critico", msg = "Falta Uso CFDI" });
                if (string.IsNullOrWhiteSpace(metodoPago)) alertas.Add(new { tipo = "warning", msg = "Falta Método de Pago (se asignará PPD por default)" });
                if (string.IsNullOrWhiteSpace(formaPago)) alertas.Add(new { tipo = "warning", msg = "Falta Forma de Pago (se asignará 99 por default)" });
                // Currency ids 0 and 3 raise nothing. Id 1 raises a critico alert and any other id
                // a warning, with the currency key in the message.
                if (currencyId != 3 && currencyId != 0) alertas.Add(new { tipo = currencyId == 1 ? "critico" : "warning", msg = $"Moneda {monedaCode} — el PAC rechazará si TC=1. Verifica antes de facturar." });
                // An empty RFC or the literal N/A counts as missing; a generic RFC does not raise
                // this alert.
                if (string.IsNullOrWhiteSpace(rfc) || rfc == "N/A") alertas.Add(new { tipo = "critico", msg = "Cliente sin RFC válido" });
                // A null, zero or negative rep id adds only an info alert, which does not affect
                // the final flag.
                if (!salesRepId.HasValue || salesRepId.Value <= 0) alertas.Add(new { tipo = "info", msg = "Sin vendedor asignado" });

                // Blank payment method, payment form and CFDI use are sent as null, and a blank
                // currency key as a dash. esSeguroParaFacturar is true only when no alert has tipo
                // critico, read through dynamic from the anonymous alert objects.
                return Ok(new {
                    ok = true,
                    id,
                    nombre          = GetStr("OfficialName"),
                    rfc,
                    rfcTipo, // código numérico del tipo
                    rfcSugerenciaUso,
                    metodoPago      = string.IsNullOrWhiteSpace(metodoPago) ? null : metodoPago,
                    formaPago       = string.IsNullOrWhiteSpace(formaPago)  ? null : formaPago,
                    usoCfdi         = string.IsNullOrWhiteSpace(usoCfdi)    ? null : usoCfdi,
                    monedaCodigo    = string.IsNullOrWhiteSpace(monedaCode) ? "—" : monedaCode,
                    monedaNombre    = monedaName,
                    currencyId,
                    salesRepId,
                    blacklist,
                    isDeleted,
                    alertas,
                    esSeguroParaFacturar = !alertas.Any(a => ((dynamic)a).tipo == "critico")
                });
            }
            catch (Exception ex)
            {
                // Any failure, including a dynamic cast on an unexpected value, becomes 500 with
                // the message prefixed by "Error: ".
                return StatusCode(500, new { ok = false, error = "Error: " + ex.Message });
            }
        }

        [HttpGet("ajustes")]
        public IActionResult VistaConfiguracion()
        {
            ViewData["MenuActivo"] = "Configuracion";
            return View("Configuracion");
        }

        /// <summary>
        /// Integraciones and BridgePool share the Configuracion menu key, and ViewBag.SubMenu tells
        /// the two apart.
        /// </summary>
        [HttpGet("integraciones")]
        public IActionResult Integraciones() { ViewData["MenuActivo"] = "Configuracion"; ViewBag.SubMenu = "Integraciones"; return View("integraciones"); }

        [HttpGet("admin-bridgepool")]
        public IActionResult AdminBridgePool() { ViewData["MenuActivo"] = "Configuracion"; ViewBag.SubMenu = "BridgePool"; return View("BridgePool"); }

        // Gestor de respaldos
        [HttpGet("respaldos")]
        public IActionResult Respaldos()
        {
            ViewData["MenuActivo"] = "Respaldos";
            // With no view name given, MVC resolves the view from the action name, here Respaldos;
            // the next two pages work the same way.
            return View();
        }

        // Gestor de licencias y módulos contratados
        [HttpGet("admin-modulos")]
        public IActionResult GestorModulos()
        {
            ViewData["MenuActivo"] = "GestorModulos";
            return View();
        }

        // NUEVA RUTA ISLAND: SDK Bridge Multi-Empresa
        [HttpGet("admin-sdkbridge")]
        public IActionResult SdkBridge()
        {
            ViewData["MenuActivo"] = "SdkBridge";
            return View();
        }

        // ─────────────────────────────────────────────────────
        // SPA: FACTURAS SDK (ISLAND ARCHITECTURE)
        // ─────────────────────────────────────────────────────
        [HttpGet("facturas-sdk")]
        public IActionResult FacturasSDK()
        {
            ViewData["MenuActivo"] = "FacturasSDK";
            return View();
        }

        [HttpGet("reportes")]
        public IActionResult Reportes() { ViewData["MenuActivo"] = "Reportes"; return View("reportes"); }

        [HttpGet("kardex")]
        public IActionResult Kardex() { ViewData["MenuActivo"] = "Reportes"; ViewBag.SubMenu = "Kardex"; return View("kardex"); }

        // ─────────────────────────────────────────────────────
        // SPA: PAGOS SDK (ISLAND ARCHITECTURE)
        // ─────────────────────────────────────────────────────
        [HttpGet("pagos-sdk")]
        public IActionResult PagosSDK()
        {
            ViewData["MenuActivo"] = "PagosSDK";
            return View();
        }

        // ─────────────────────────────────────────────────────
        // SPA: SYNC CONTABILIDAD PRO
        // ─────────────────────────────────────────────────────
        [HttpGet("sync-contabilidad")]
        public IActionResult SyncContabilidad()
        {
            // Sets the FacturasSDK menu key rather than a key of its own, so the same menu entry
            // is marked for both pages.
            ViewData["MenuActivo"] = "FacturasSDK";
            return View();
        }

        // ─────────────────────────────────────────────────────
        // SPA: CONTABILIDAD ELECTRÓNICA SAT
        // ─────────────────────────────────────────────────────
        [HttpGet("contabilidad/polizas")]
        public IActionResult ContabilidadPolizas() { ViewData["MenuActivo"] = "Contabilidad"; ViewBag.SubMenu = "Polizas"; return View("~/Views/EnlaceComercialPro/Contabilidad/Polizas.cshtml"); }

        /// <summary>
        /// Both accounting pages load their views by full path from a Contabilidad subfolder.
        /// </summary>
        [HttpGet("contabilidad/comparativo")]
        public IActionResult ContabilidadComparativo() { ViewData["MenuActivo"] = "Contabilidad"; ViewBag.SubMenu = "Comparativo"; return View("~/Views/EnlaceComercialPro/Contabilidad/Comparativo.cshtml"); }

        /// <summary>
        /// Product page gated by the same module filter as orders, with the inventory and
        /// commercial module keys.
        /// </summary>
        [RequiresModule("MOD_INVENTARIOS", "MOD_COMERCIAL")]
        [HttpGet("productos")] public IActionResult VistaProductos() { ViewData["MenuActivo"] = "Productos"; return View("Productos"); }
        /// <summary>
        /// Always answers 200, and success and sdkInitialized carry the state. The 3-second timeout
        /// keeps the check short, and a timeout or refused connection lands in the catch.
        /// </summary>
        [HttpGet("status-sdk")]
        public async Task<IActionResult> GetStatusSdk()
        {
            try
            {
                var client = _bridgeFactory.Create();
                client.Timeout = TimeSpan.FromSeconds(3);
                var response = await client.GetAsync("sdk/test");
                var resBody = await response.Content.ReadAsStringAsync();
                if (response.IsSuccessStatusCode)
                {
                    // A 2xx reply can still report failure in its body, so the raw text is
                    // searched for an "error" key or success false, with or without a space after
                    // the colon.
                    if (resBody.Contains("\"error\":") || resBody.Contains("\"success\":false") || resBody.Contains("\"success\": false"))
                    {
                        return Ok(new { success = false, sdkInitialized = false, message = "SDK Bridge en línea pero SDK no inicializado" });
                    }
                    return Ok(new { success = true, sdkInitialized = true, message = "SDK Bridge en línea" });
                }
                // Any non-2xx status from the bridge is reported as bridge errors or offline, with
                // no detail passed on.
                return Ok(new { success = false, sdkInitialized = false, message = "SDK Bridge con errores internos o fuera de línea" });
            }
            catch
            {
                return Ok(new { success = false, sdkInitialized = false, message = "No hay conexión con el Bridge (Servidor apagado)" });
            }
        }

        /// <summary>
        /// Lists products from the view with Existencia fixed at 0, then tries to fill in real
        /// stock from the bridge. A bridge failure only leaves stock at 0, while a database failure
        /// returns 500.
        /// </summary>
        [HttpGet("productos/lista")]
        public async Task<IActionResult> GetLista()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var sql = @"
                    SELECT 
                        ProductID AS Id,
                        ProductID AS IdProducto,
                        ISNULL(ProductKey, '') AS AltId,
                        ProductName AS Nombre,
                        Category1 AS Familia,
                        PriceList AS Precio,
                        ISNULL(ClaveProdServ, '') AS ClaveSat,
                        ISNULL(ClaveUnidad, '') AS UnidadSat,
                        CASE WHEN ForSale = 'SI' THEN 1 ELSE 0 END AS Disponible,
                        CASE WHEN SaleNegative = 'SI' THEN 1 ELSE 0 END AS VentaNegativo,
                        CAST(0 AS FLOAT) AS Existencia
                    FROM vwLBSProductList WITH(NOLOCK)
                    ORDER BY ProductID";
                
                // Materialized into a list so that the stock loop updates the same row objects
                // that are then returned.
                var rawProductos = await db.QueryAsync<dynamic>(sql);
                var productos = rawProductos.ToList();

                try
                {
                    var client = _bridgeFactory.Create();
                    // 5-second cap: on timeout the inner catch drops the error and the list goes
                    // out without stock.
                    client.Timeout = TimeSpan.FromSeconds(5);
                    var response = await client.GetAsync("sdk/productos/existencias-todas");
                    if (response.IsSuccessStatusCode)
                    {
                        var resBody = await response.Content.ReadAsStringAsync();
                        // A body containing an "error" key is skipped. Otherwise it must be a JSON
                        // object of product code to number, or deserialization throws into the
                        // inner catch.
                        if (!resBody.Contains("\"error\":"))
                        {
                            var existenciasDic = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, double>>(resBody);
                            if (existenciasDic != null)
                            {
                                foreach (var p in productos)
                                {
                                    // The key is the product id as text, e.g. ProductID 42 matches
                                    // the entry "42"; products without an entry keep 0.
                                    string codigo = p.Id?.ToString() ?? "";
                                    if (existenciasDic.ContainsKey(codigo))
                                    {
                                        p.Existencia = existenciasDic[codigo];
                                    }
                                }
                            }
                        }
                    }
                }
                catch { }

                return Ok(productos);
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, error = ex.Message }); }
        }

        [HttpGet("productos/existencia")]
        public async Task<IActionResult> GetExistencia(string codigo)
        {
            try
            {
                var client = _bridgeFactory.Create();
                // The code is appended to the query string as given. On 2xx the bridge's body is
                // passed through unchanged; any other status becomes 400 with a generic message.
                var response = await client.GetAsync($"sdk/productos/existencia?codigo={codigo}");
                if (response.IsSuccessStatusCode)
                {
                    var resBody = await response.Content.ReadAsStringAsync();
                    return Content(resBody, "application/json");
                }
                return BadRequest(new { ok = false, error = "No se pudo contactar con el Bridge SDK." });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, error = ex.Message }); }
        }

        /// <summary>
        /// Forwards the request body, serialized again as JSON, to the bridge's product endpoint.
        /// The bridge's reply is returned verbatim on success, and any non-success status becomes
        /// 400 without the bridge's details.
        /// </summary>
        [HttpPost("productos/guardar")]
        public async Task<IActionResult> Guardar([FromBody] dynamic data)
        {
            try
            {
                var client = _bridgeFactory.Create();
                var jsonString = System.Text.Json.JsonSerializer.Serialize(data);
                var content = new StringContent(jsonString, System.Text.Encoding.UTF8, "application/json");
                
                var response = await client.PostAsync("sdk/productos", content);
                
                if (response.IsSuccessStatusCode)
                {
                    var resBody = await response.Content.ReadAsStringAsync();
                    return Content(resBody, "application/json");
                }
                return BadRequest(new { ok = false, error = "Error al comunicarse con el Bridge SDK." });
            }
            catch (Exception ex) { return StatusCode(500, new { ok = false, error = ex.Message }); }
        }

        [HttpGet("productos/sugerir-sat")]
        public async Task<IActionResult> SugerirClaveSat([FromQuery] string producto, [FromServices] EnlaceComercialPro.Services.IAIService aiService)
        {
            // Empty or whitespace-only names are refused with a plain-text 400 before the AI
            // service is called.
            if (string.IsNullOrWhiteSpace(producto)) 
                return BadRequest("El nombre del producto no puede estar vacío");

            try
            {
                // In this verbatim interpolated string, double braces print literal braces and
                // doubled quotes print quotes, so the example array reaches the model as JSON. The
                // product text goes inside single quotes exactly as typed.
                var prompt = $@"
Eres un experto contador y facturador en México. El usuario necesita la clave de producto/servicio del SAT (ClaveProdServ de 8 dígitos) correcta para el siguiente producto o servicio:

Producto descrito: '{producto}'

Busca en la base de datos conceptual del Catálogo de Productos y Servicios del SAT versión 4.0.
Devuelve EXACTAMENTE las 3 mejores sugerencias como un arreglo de objetos JSON con dos llaves: 'clave' (string, 8 digitos) y 'descripcion' (string). No agregues texto markdown, no digas 'aquí tienes', solo devuelve el JSON puro (un arreglo puro).
Ejemplo:
[
  {{ ""clave"": ""43211500"", ""descripcion"": ""Computadoras"" }},
  {{ ""clave"": ""43211503"", ""descripcion"": ""Computadoras de teclado o tableta"" }},
  ...
]";

                // The service's reply counts as a failure when it starts with "Error", ignoring
                // case, and is returned as 500 with that text.
                var result = await aiService.GetCompletionAsync(prompt);
                
                if (result.StartsWith("Error", StringComparison.OrdinalIgnoreCase)) 
                    return StatusCode(500, new { ok = false, error = result });
                
                // Limpiar si la IA mete bloques de markdown ```json ... ```
                result = result.Trim();
                // Fence stripping traced: "```json\n[..]\n```" loses its first 7 characters, then
                // no longer starts with a fence because it now begins with a newline, loses its
                // closing 3 backticks, and the final Trim leaves "[..]". A bare ``` fence is
                // caught by the second check instead.
                if (result.StartsWith("```json")) result = result.Substring(7);
                if (result.StartsWith("```")) result = result.Substring(3);
                if (result.EndsWith("```")) result = result.Substring(0, result.Length - 3);
                // The cleaned text is sent with a JSON content type and is not parsed here.
                result = result.Trim();

                // Con la IA y strings de SAT es mejor pasar como texto directo si el modelo responde un JSON limpio.
                return Content(result, "application/json");
            }
            catch (Exception ex)
            {
                // Connection or service exceptions become 500 with the message after a fixed
                // prefix.
                return StatusCode(500, new { ok = false, error = "Error conectando con la IA: " + ex.Message });
            }
        }

        [HttpGet("convertidor")] public IActionResult VistaConvertidor() { ViewData["MenuActivo"] = "Convertidor"; return View("Convertidor"); }

[HttpGet("empleados")]
public IActionResult VistaEmpleados() { ViewData["MenuActivo"] = "Empleados"; return View("Empleados"); }

/// <summary>
/// idCR is optional and reaches the view through ViewBag.IdCRInicial, null when absent.
/// </summary>
[HttpGet("subir-comprobante")] 
public IActionResult VistaSubirComprobante(int? idCR = null) 
{ 
    ViewData["MenuActivo"] = "SubirComprobante";
    ViewBag.IdCRInicial = idCR;
    return View("SubirComprobante"); 
}

// API para saber qué cliente es y totales del Documento Original
[HttpGet("obtener-info-contrarecibo/{id}")]
public async Task<IActionResult> GetInfoContraRecibo(int id)
{
    try
    {
        using var db = new SqlConnection(_connectionString);
        var maestroSql = @"
                    SELECT c.IdContraRecibo, b.OfficialName, b.BusinessEntityID, c.FechaCR 
                    FROM ECP_ContraRecibos c 
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID 
                    WHERE c.IdContraRecibo = @id";
        // The master row is fetched before the role check, so an unknown id gives 404 to every
        // role.
        var cr = await db.QueryFirstOrDefaultAsync(maestroSql, new { id });
        
        if (cr == null) return NotFound(new { error = "Contra Recibo no encontrado." });

        var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
        // Cliente and Compras users may only see contra-recibos whose BusinessEntityID, as text,
        // equals their ClienteId claim; a missing claim also gives 403.
        if (rol == "Cliente" || rol == "Compras")
        {
            var clienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
            string duenoId = Convert.ToString(cr.BusinessEntityID);
            if (string.IsNullOrEmpty(clienteId) || clienteId != duenoId) return Forbid();
        }

        // For each folio of this contra-recibo, CROSS APPLY picks one non-cancelled document of
        // the filtered type: a stamped one (with UUID) first, then the higher total, then the
        // higher DocumentID. Folios with no match are dropped. monto is rounded to two decimals,
        // and timbrado is 1 when the chosen document has a UUID.
        var fechasSql = @"
                    SELECT df.Folio as folio, ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as monto, 
                           ISNULL(doc.Balance, 0) as saldo, 
                           CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END as timbrado
                    FROM ECP_DetalleFacturas df 
                    CROSS APPLY (
                        SELECT TOP 1 doc.Total, doc.Balance, doc.DocumentID
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = df.Folio AND doc.CancelledOn IS NULL AND doc.DocumentTypeID = 5
                        ORDER BY CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC, doc.Total DESC, doc.DocumentID DESC
                    ) doc
                    LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                    WHERE df.IdContraRecibo = @id";
        var folios = await db.QueryAsync(fechasSql, new { id });

        // TotalMonto adds up the already rounded monto values and is 0 when no folio matched.
        return Ok(new { 
            success = true, 
            IdContraRecibo = id,
            BusinessEntityID = cr.BusinessEntityID, 
            OfficialName = cr.OfficialName,
            RevisionDate = cr.FechaCR,
            TotalMonto = folios.Sum(f => (decimal)f.monto),
            Folios = folios
        });
    }
    catch(Exception ex) { return StatusCode(500, new { ok = false, error = ex.Message }); }
}


[HttpGet("salud")] 
public IActionResult VistaSalud() { ViewData["MenuActivo"] = "Salud"; return View("salud"); }


[HttpGet("cumplimiento-fiscal")] 
public async Task<IActionResult> VistaCumplimiento() 
{ 
    ViewData["MenuActivo"] = "Fiscal";
    ViewBag.SubMenu = "Cumplimiento";
    
    // Client users get their ClienteId claim as the entity id, or "0" when the claim is missing;
    // every other role gets "0".
    var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
    if (rol == "Cliente" || rol == "Compras") {
        var clienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
        ViewBag.IdEntidad = clienteId ?? "0";
    } else {
        // Corporativo / Staff
        ViewBag.IdEntidad = "0";
    }
    using var db = new SqlConnection(_connectionString);
    // The display name comes from an entity flagged IsOwned, with a fixed default when no row is
    // found.
    var empresaEmisora = await db.QueryFirstOrDefaultAsync<string>("SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1");
    ViewBag.NombreEntidad = empresaEmisora ?? "CORPORATIVO";
    return View("cumplimiento");
}

// ─────────────────────────────────────────────────────
// SPA: PARÁMETROS POR MÓDULO (Remote Config)
// ─────────────────────────────────────────────────────
[HttpGet("admin-parametros")]
public IActionResult VistaAdminParametros()
{
    // Same Configuracion menu key as the other settings pages, with its own SubMenu value.
    ViewData["MenuActivo"] = "Configuracion";
    ViewBag.SubMenu = "ParametrosModulos";
    return View("admin_parametros");
}


/// <summary>
/// Builds the printable HTML for one contra-recibo. It loads the master row, checks ownership for
/// client roles, finds a date column for invoices, fetches the invoice lines and groups them by
/// plant, then renders a Scriban template. Not-found, missing-template and exception paths return
/// plain text.
/// </summary>
[HttpGet("imprimir-formato/{id}")]
        public async Task<IActionResult> ImprimirFormato(int id)
        {
            try 
            {
                using var db = new SqlConnection(_connectionString);

                var maestroSql = @"
                    SELECT m.IdContraRecibo, m.FechaCR, c.OfficialName, m.Planta, m.BusinessEntityID
                    FROM ECP_ContraRecibos m
                    INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON m.BusinessEntityID = c.BusinessEntityID
                    WHERE m.IdContraRecibo = @id";
                var maestro = await db.QueryFirstOrDefaultAsync(maestroSql, new { id });

                // An unknown id returns a plain-text message rather than a 404 status.
                if (maestro == null) return Content($"No se encontró el Contra Recibo #{id} en la base de datos.");

                var rol = User.Claims.FirstOrDefault(c => c.Type == System.Security.Claims.ClaimTypes.Role)?.Value;
                // Same ownership rule as the contra-recibo info endpoint: a client user's
                // ClienteId claim must equal the record's BusinessEntityID.
                if (rol == "Cliente" || rol == "Compras")
                {
                    var clienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    string duenoId = Convert.ToString(maestro.BusinessEntityID);
                    if (string.IsNullOrEmpty(clienteId) || clienteId != duenoId) return Forbid();
                }

                // --- OBTENER NOMBRE DE LA EMPRESA EMISORA DE FORMA DINÁMICA ---
                string? empresaEmisora = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 OfficialName FROM orgBusinessEntity WITH(NOLOCK) WHERE IsOwned = 1"
                );

                // Picks the first docDocument column, by column order, whose type is one of the
                // listed system type ids and whose name does not contain "Cancel". CreatedOn is
                // used when none matches. The name comes from the catalog and is spliced into the
                // invoice query below.
                var dateCol = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID('docDocument') AND system_type_id IN (40, 42, 43, 58, 61) AND name NOT LIKE '%Cancel%' ORDER BY column_id");
                if (string.IsNullOrEmpty(dateCol)) dateCol = "CreatedOn"; 

                // The inner query merges detail rows that share the same trimmed folio and plant,
                // keeping the lowest idFactura as idOriginal and the lowest Orden, with null Orden
                // counted as 0. For each folio, CROSS APPLY picks the document whose id equals
                // idOriginal, then a non-zero total, then stamped, then the newest. Folios without
                // a document drop out, and rows are ordered by Orden, then idOriginal.
                var facturasSql = $@"
                    SELECT 
                        df.Folio as FolioFactura, 
                        CONVERT(varchar, doc.{dateCol}, 103) as FechaFactura, 
                        ROUND(CAST(ISNULL(doc.SubTotal, 0) AS DECIMAL(18,2)), 2) as Subtotal,
                        ROUND(CAST(ISNULL(doc.TotalTax, 0) AS DECIMAL(18,2)), 2) as Impuestos,
                        ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as Total,
                        ISNULL(doc.Title, '') as TituloFactura, 
                        df.Planta as Planta
                    FROM (
                        SELECT LTRIM(RTRIM(Folio)) as Folio, IdContraRecibo, LTRIM(RTRIM(Planta)) as Planta, MIN(idFactura) as idOriginal, MIN(ISNULL(Orden, 0)) as Orden 
                        FROM ECP_DetalleFacturas WITH(NOLOCK) 
                        WHERE IdContraRecibo = @id
                        GROUP BY LTRIM(RTRIM(Folio)), IdContraRecibo, LTRIM(RTRIM(Planta))
                    ) df 
                    CROSS APPLY (
                        SELECT TOP 1 doc.SubTotal, doc.TotalTax, doc.Total, doc.Title, doc.{dateCol}
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE LTRIM(RTRIM(doc.Folio)) = df.Folio 
                          AND doc.CancelledOn IS NULL 
                          AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.DocumentID = df.idOriginal THEN 1 ELSE 0 END DESC, -- Prioridad al ID guardado
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC, -- Ignorar versiones en cero
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC, -- Prioridad a timbradas
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    ORDER BY df.Orden ASC, df.idOriginal ASC";
                    
                // Listed once so the grouping and the three grand totals below all iterate the
                // same rows.
                var facturas = (await db.QueryAsync<dynamic>(facturasSql, new { id })).ToList();

                // Blank plants go under SIN PLANTA, and other plants are trimmed and upper-cased,
                // so "Norte " and "norte" share one group. Line amounts and group totals become N2
                // strings, whose separators follow the current culture.
                var plantasAgrupadas = facturas.GroupBy(x => string.IsNullOrEmpty((string)x.Planta) ? "SIN PLANTA" : ((string)x.Planta).Trim().ToUpper())
                                               .Select(g => new {
                                                   llave = g.Key,
                                                   detalles = g.Select(i => new {
                                                        folio = (object)i.FolioFactura,
                                                        fechaFactura = (object)i.FechaFactura,
                                                        subtotal = ((decimal)i.Subtotal).ToString("N2"),
                                                        impuestos = ((decimal)i.Impuestos).ToString("N2"),
                                                        total = ((decimal)i.Total).ToString("N2"),
                                                        tituloFactura = (object)i.TituloFactura
                                                   }).ToList(),
                                                   tSubtotal = g.Sum(x => Math.Round((decimal?)x.Subtotal ?? 0, 2)).ToString("N2"),
                                                   tImpuestos = g.Sum(x => Math.Round((decimal?)x.Impuestos ?? 0, 2)).ToString("N2"),
                                                   tTotal = g.Sum(x => Math.Round((decimal?)x.Total ?? 0, 2)).ToString("N2")
                                               }).ToList();
                
                // usarSinPlanta is false only when every line falls under SIN PLANTA, e.g. all
                // plants blank. With no invoices there are no groups, so it is true.
                bool usarSinPlanta = !(plantasAgrupadas.Count == 1 && plantasAgrupadas.First().llave == "SIN PLANTA");

                // Grand totals cover all plants. The SQL already rounded each value to two
                // decimals, so the Math.Round calls leave those sums unchanged, and Total is
                // summed without one.
                decimal totalGralImporte = facturas.Sum(item => (decimal)(item.Total ?? 0m));
                decimal totalSubtotalCalculado = facturas.Sum(item => Math.Round((decimal?)item.Subtotal ?? 0, 2));
                decimal totalTaxCalculado = facturas.Sum(item => Math.Round((decimal?)item.Impuestos ?? 0, 2));

                // The contra-recibo date goes into maestro.fechaFactura as dd/MM/yyyy and falls
                // back to today when FechaCR is null. Default names replace a missing issuer or
                // client name.
                var modeloScriban = new {
                    id = id,
                    empresaEmisora = empresaEmisora ?? "ENLACE COMERCIAL PRO",
                    maestro = new { 
                        fechaFactura = ((DateTime?)maestro.FechaCR)?.ToString("dd/MM/yyyy") ?? DateTime.Now.ToString("dd/MM/yyyy"), 
                        cliente = (object)maestro.OfficialName ?? "CLIENTE",
                        idContraRecibo = id
                    },
                    totalMonto = totalGralImporte.ToString("N2"),
                    totalSubtotal = totalSubtotalCalculado.ToString("N2"),
                    totalTax = totalTaxCalculado.ToString("N2"),
                    plantas = plantasAgrupadas,
                    usarSinPlanta = usarSinPlanta
                };

                // The template is read from a fixed path on disk on every call. If the file is
                // missing, the caller gets a plain-text message naming the path.
                var rutaPlantilla = @"C:\EnlaceComercialPro\Plantillas\ContraRecibo.html";
                if (!System.IO.File.Exists(rutaPlantilla)) return Content("No se encontró la plantilla en: " + rutaPlantilla);

                // Parsed again for each request; the rendered HTML is returned with a text/html
                // content type.
                var template = Scriban.Template.Parse(await System.IO.File.ReadAllTextAsync(rutaPlantilla));
                var resultado = await template.RenderAsync(modeloScriban);

                return Content(resultado, "text/html");
            }
            catch (Exception ex)
            {
                // Any exception, from SQL or from the template, is reported as plain text with its
                // message rather than as an error status.
                return Content("Ocurrió un error al generar el reporte: " + ex.Message);
            }
        }
    }
}
