/*
 * Exposes the accounting endpoints under api/EnlaceComercialPro/contabilidad and relays each call
 * to the bridge at _baseUrl. The bridge's body is returned as JSON with status 200, whatever
 * status the bridge itself answered with. Every endpoint except the company list and the
 * active-RFC lookup first replaces the client's contabDb with the result of ContabDbActivaAsync,
 * and stops with ErrorContabDb() when that is blank, so the database is always chosen on the
 * server. Query values are percent-encoded with Uri.EscapeDataString. Most failures, an
 * unreachable bridge included, become a 200 reply with success false, so callers must read the
 * success flag rather than the HTTP status.
 */
using System.Net.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Integración con el bridge .NET local.
/// Toda la lógica pesada (build de pólizas desde XMLs, catálogos, control de timbrado) vive en
/// el bridge; este front solo enruta y resuelve <c>contabDB</c>.
/// </summary>
[Microsoft.AspNetCore.Authorization.Authorize]
[Route("api/EnlaceComercialPro")]
public class ContabilizacionController : ContabilidadAgenteBase
{
    /// <summary>
    /// Holds no state of its own. The configuration, bridge client factory, logger and company
    /// context all go to ContabilidadAgenteBase, and the members used below that are not declared
    /// here (_baseUrl, _bridgeFactory, _logger, _connectionString and the helpers) are inherited.
    /// </summary>
    public ContabilizacionController(
        Microsoft.Extensions.Configuration.IConfiguration configuration,
        BridgeHttpClientFactory bridgeFactory,
        ILogger<ContabilizacionController> logger,
        ICompanyContext companyContext)
        : base(configuration, bridgeFactory, logger, companyContext) { }

    /// <summary>
    /// Returns the accounting companies the caller may pick, by one of three paths. In
    /// SinComercialContab mode at most the one company from EmpresaContableActualAsync is returned.
    /// Admin roles get the bridge catalog verbatim. Everyone else gets the catalog cut down to
    /// their own organization's entries.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/empresas")]
    public async Task<IActionResult> ContabilidadEmpresas()
    {
        // Invalid JSON from the bridge makes JsonNode.Parse throw, and that also lands in the
        // catch below, reported as an unavailable bridge.
        try
        {
            // Checked first, so in this mode the bridge is never contacted and the role checks
            // below never run.
            if (SinComercialContab())
            {
                // tenant: SOLO la empresa activa — derivada por RFC interno (nunca por DB→RFC,
                // que se confunde entre sociedades con el mismo nombre)
                var emp = await EmpresaContableActualAsync();
                // A missing company yields success true with an empty empresas array, not an
                // error. Otherwise the array holds one item with the keys contabDb, nombre and
                // rfc.
                return Ok(new
                {
                    success = true,
                    empresas = emp == null
                        ? Array.Empty<object>()
                        : new object[] { new { contabDb = emp.Db, nombre = emp.Nombre, rfc = emp.Rfc } }
                });
            }

            using HttpClient httpClient = _bridgeFactory.Create();
            // The bridge's status code is not examined; whatever body it sends is either filtered
            // below or relayed as-is.
            var respStr = await (await httpClient.GetAsync(_baseUrl + "/api/Contabilidad/empresas"))
                                           .Content.ReadAsStringAsync();
            // Users in Admin, SuperAdmin or Administrador skip the filter and receive every
            // company the bridge lists.
            if (!(User.IsInRole("Admin") || User.IsInRole("SuperAdmin") || User.IsInRole("Administrador")))
            {
                // Cuenta de tenant: SOLO las empresas contables de SU organización — nadie
                // ve nombres/RFC de otro cliente.
                var jTenant = System.Text.Json.Nodes.JsonNode.Parse(respStr) as System.Text.Json.Nodes.JsonObject;
                // A reply that is not an object, or that has no empresas array, is answered with
                // success false. This also guarantees that jTenant is non-null where it is written
                // further down.
                var empsTenant = jTenant?["empresas"] as System.Text.Json.Nodes.JsonArray;
                if (empsTenant == null)
                    return Ok(new { success = false, error = "Respuesta del bridge sin catálogo de empresas." });
                // A company is kept if it matches either key: its db equals orgCode, ignoring
                // case, or its normalized rfc appears in rfcsOrg. Example: orgCode "emp01" keeps
                // an item whose db is "EMP01".
                var orgCode = await DerivarContabDbTenantAsync();
                var rfcsOrg = await RfcsPropiosTenantAsync();
                var filtradas = new System.Text.Json.Nodes.JsonArray();
                // Each kept node is deep-cloned before it is added, because a JsonNode can belong
                // to only one parent and o still belongs to empsTenant. Adding it directly would
                // throw InvalidOperationException.
                foreach (var emp in empsTenant)
                {
                    // Entries that are not JSON objects are dropped silently.
                    if (emp is not System.Text.Json.Nodes.JsonObject o) continue;
                    // Missing fields read as empty strings. The rfc is trimmed and upper-cased, so
                    // " abc " is compared as "ABC".
                    var empDb = o["db"]?.ToString() ?? "";
                    var empRfc = (o["rfc"]?.ToString() ?? "").Trim().ToUpperInvariant();
                    // The non-blank orgCode guard stops an empty code from matching items whose db
                    // is missing, since those read as "" above. Likewise, an empty rfc never
                    // matches.
                    if ((!string.IsNullOrWhiteSpace(orgCode) && string.Equals(empDb, orgCode, StringComparison.OrdinalIgnoreCase))
                        || (empRfc.Length > 0 && rfcsOrg.Contains(empRfc)))
                        filtradas.Add(o.DeepClone());
                }
                // Replacing only the empresas property keeps every other top-level property of the
                // bridge reply as it came.
                jTenant!["empresas"] = filtradas;
                return Content(jTenant.ToJsonString(), "application/json");
            }
            // Relayed without parsing, so admin callers get the bridge body even when it is not
            // valid JSON, whereas the tenant path would throw on it.
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadEmpresas: bridge no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible en este servidor." });
        }
    }

    /// <summary>
    /// Creates one journal entry on the bridge from a single CFDI identified by uuid, with asiento
    /// and fecha as optional extras.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/crear-poliza")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadCrearPoliza(string contabDb, string uuid = "", string asiento = "", string fecha = "")
    {
        // A missing database is reported before a missing uuid, so a request lacking both gets the
        // database error.
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        if (string.IsNullOrWhiteSpace(uuid))     return Ok(new { success = false, error = "Falta el UUID/Número/UUID_P del CFDI." });
        try
        {
            using HttpClient httpClient = BridgeContab();
            // This call allows 90 seconds. If the client from BridgeContab() has already sent a
            // request, setting Timeout throws InvalidOperationException, and the empty catch then
            // leaves the existing timeout in place.
            try { httpClient.Timeout = TimeSpan.FromSeconds(90); } catch { }
            // Example: asiento "A 1" is appended as &asiento=A%201. A blank asiento or fecha is
            // left out of the URL entirely rather than sent empty.
            string url = $"{_baseUrl}/api/Contabilidad/crear-poliza?contabDb={Uri.EscapeDataString(contabDb)}&uuid={Uri.EscapeDataString(uuid)}";
            if (!string.IsNullOrWhiteSpace(asiento)) url += "&asiento=" + Uri.EscapeDataString(asiento);
            if (!string.IsNullOrWhiteSpace(fecha))  url += "&fecha=" + Uri.EscapeDataString(fecha);

            // The POST carries no body; all inputs travel in the query string.
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadCrearPoliza: bridge no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Creates entries in bulk. dir defaults to recibidas and is always sent, top (default 25) goes
    /// as a plain integer, and tipo, asiento, desde and hasta are sent only when non-blank.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/crear-polizas-masivo")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadCrearPolizasMasivo(
        string contabDb, string dir = "recibidas", string tipo = "", string asiento = "",
        string desde = "", string hasta = "", int top = 25, int force = 0)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            // The batch call gets 300 seconds, guarded the same way as the single-entry timeout.
            try { httpClient.Timeout = TimeSpan.FromSeconds(300); } catch { }
            string url = $"{_baseUrl}/api/Contabilidad/crear-polizas-masivo?contabDb={Uri.EscapeDataString(contabDb)}&dir={Uri.EscapeDataString(dir ?? "recibidas")}&top={top}";
            if (!string.IsNullOrWhiteSpace(tipo)) url += "&tipo=" + Uri.EscapeDataString(tipo);
            if (!string.IsNullOrWhiteSpace(asiento)) url += "&asiento=" + Uri.EscapeDataString(asiento);
            if (!string.IsNullOrWhiteSpace(desde)) url += "&desde=" + Uri.EscapeDataString(desde);
            if (!string.IsNullOrWhiteSpace(hasta)) url += "&hasta=" + Uri.EscapeDataString(hasta);
            // force is forwarded only when it is exactly 1; 0, 2 or negative values all leave the
            // flag off.
            if (force == 1) url += "&force=1";
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception)
        {
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Rebuilds entries on the bridge, either for one entry chosen by polizaGuid or for a date
    /// range.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/reconstruir-add")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadReconstruirAdd(
        string contabDb, string desde = "", string hasta = "", string polizaGuid = "", string metodo = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            try { httpClient.Timeout = TimeSpan.FromSeconds(300); } catch { }
            string url = $"{_baseUrl}/api/Contabilidad/reconstruir-add?contabDb={Uri.EscapeDataString(contabDb)}";
            // polizaGuid takes precedence: when it is set, desde and hasta are not sent at all.
            // Otherwise both are always sent, even when blank, so a call with neither produces
            // desde=&hasta=.
            if (!string.IsNullOrWhiteSpace(polizaGuid)) url += "&polizaGuid=" + Uri.EscapeDataString(polizaGuid);
            else { url += "&desde=" + Uri.EscapeDataString(desde ?? "") + "&hasta=" + Uri.EscapeDataString(hasta ?? ""); }
            // metodo is independent of the choice above and is appended in either case when
            // non-blank.
            if (!string.IsNullOrWhiteSpace(metodo)) url += "&metodo=" + Uri.EscapeDataString(metodo);
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadReconstruirAdd: bridge no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Relays the bridge's asientos list for the resolved database, with the client's default
    /// timeout.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/asientos")]
    public async Task<IActionResult> ContabilidadAsientos(string contabDb)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            var respStr = await (await httpClient.GetAsync(_baseUrl + $"/api/Contabilidad/asientos?contabDb={Uri.EscapeDataString(contabDb)}"))
                                           .Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Reads the settings that ContabilidadConfigSet writes under the same route.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/config")]
    public async Task<IActionResult> ContabilidadConfigGet(string contabDb)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            var respStr = await (await httpClient.GetAsync(_baseUrl + $"/api/Contabilidad/config?contabDb={Uri.EscapeDataString(contabDb)}"))
                                           .Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Access comes from the admin roles, not from the Interno policy and permission filter that
    /// guard the read endpoint.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ValidateAntiForgeryToken]
    [HttpPost("contabilidad/config")]
    public async Task<IActionResult> ContabilidadConfigSet(string contabDb,
        string compraProvision = "", string compraNotaCredito = "", string cobroRep = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            // All three values are always sent, with null turned into "". Leaving one out of the
            // request therefore sends it as empty rather than omitting it.
            string url = $"{_baseUrl}/api/Contabilidad/config?contabDb={Uri.EscapeDataString(contabDb)}"
                       + $"&compraProvision={Uri.EscapeDataString(compraProvision ?? "")}"
                       + $"&compraNotaCredito={Uri.EscapeDataString(compraNotaCredito ?? "")}"
                       + $"&cobroRep={Uri.EscapeDataString(cobroRep ?? "")}";
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Read side of the JSON-bodied ContabilidadCuentasImpuestoSet below.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/cuentas-impuesto")]
    public async Task<IActionResult> ContabilidadCuentasImpuestoGet(string contabDb)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            var respStr = await (await httpClient.GetAsync(_baseUrl + $"/api/Contabilidad/cuentas-impuesto?contabDb={Uri.EscapeDataString(contabDb)}"))
                                           .Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Limited to the admin roles, like ContabilidadConfigSet. The JSON body is bound as a
    /// JsonElement, and this method does not inspect its shape.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("contabilidad/cuentas-impuesto")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadCuentasImpuestoSet(string contabDb,
        [FromBody] System.Text.Json.JsonElement body)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            // The raw JSON text of body is relayed unchanged. StringContent with UTF-8 and
            // application/json sets the Content-Type the bridge receives.
            var resp = await httpClient.PostAsync(
                _baseUrl + $"/api/Contabilidad/cuentas-impuesto?contabDb={Uri.EscapeDataString(contabDb)}",
                new System.Net.Http.StringContent(body.GetRawText(), System.Text.Encoding.UTF8, "application/json"));
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/plantilla")]
    public async Task<IActionResult> ContabilidadPlantilla(string contabDb, string @base = "", string asiento = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = _baseUrl + $"/api/Contabilidad/plantilla?contabDb={Uri.EscapeDataString(contabDb)}&base={Uri.EscapeDataString(@base ?? "")}&asiento={Uri.EscapeDataString(asiento ?? "")}";
            var respStr = await (await httpClient.GetAsync(url)).Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Account search: q and rol are always sent, empty when not given, so the bridge sees the keys
    /// on every call.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/cuentas")]
    public async Task<IActionResult> ContabilidadCuentas(string contabDb, string q = "", string rol = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            var respStr = await (await httpClient.GetAsync(_baseUrl + $"/api/Contabilidad/cuentas?contabDb={Uri.EscapeDataString(contabDb)}&q={Uri.EscapeDataString(q ?? "")}&rol={Uri.EscapeDataString(rol ?? "")}"))
                                           .Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// rfc is required. nombre and codigoGastos are optional and are sent as empty values when
    /// absent.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/crear-subcuenta-proveedor")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadCrearSubcuentaProveedor(string contabDb, string rfc,
        string nombre = "", string codigoGastos = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        if (string.IsNullOrWhiteSpace(rfc)) return Ok(new { success = false, error = "Falta el RFC del proveedor." });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = $"{_baseUrl}/api/Contabilidad/crear-subcuenta-proveedor?contabDb={Uri.EscapeDataString(contabDb)}&rfc={Uri.EscapeDataString(rfc)}&nombre={Uri.EscapeDataString(nombre ?? "")}&codigoGastos={Uri.EscapeDataString(codigoGastos ?? "")}";
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Same shape as the subaccount call, but it sends codigoGastos and codigoPorPagar for the
    /// supplier identified by rfc. Both are always present in the URL.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/asignar-cuentas-proveedor")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadAsignarCuentasProveedor(string contabDb, string rfc, string codigoGastos = "", string codigoPorPagar = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        if (string.IsNullOrWhiteSpace(rfc)) return Ok(new { success = false, error = "Falta el RFC del proveedor." });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = $"{_baseUrl}/api/Contabilidad/asignar-cuentas-proveedor?contabDb={Uri.EscapeDataString(contabDb)}&rfc={Uri.EscapeDataString(rfc)}&codigoGastos={Uri.EscapeDataString(codigoGastos ?? "")}&codigoPorPagar={Uri.EscapeDataString(codigoPorPagar ?? "")}";
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// GET and POST share the alta-proveedor route. This GET sends the parameters without commit,
    /// while ContabilidadAltaProveedorCommit below sends the same ones plus commit=1. Both require
    /// rfc and nombre, and both stop when either is blank.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/alta-proveedor")]
    public async Task<IActionResult> ContabilidadAltaProveedorPreview(string contabDb, string rfc, string nombre, string codigoGastos = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        if (string.IsNullOrWhiteSpace(rfc) || string.IsNullOrWhiteSpace(nombre)) return Ok(new { success = false, error = "Faltan RFC y nombre del proveedor." });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = $"{_baseUrl}/api/Contabilidad/alta-proveedor?contabDb={Uri.EscapeDataString(contabDb)}&rfc={Uri.EscapeDataString(rfc)}&nombre={Uri.EscapeDataString(nombre)}&codigoGastos={Uri.EscapeDataString(codigoGastos ?? "")}";
            var respStr = await (await httpClient.GetAsync(url)).Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Same query as the GET preview plus commit=1. As a POST it also needs a valid antiforgery
    /// token.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/alta-proveedor")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadAltaProveedorCommit(string contabDb, string rfc, string nombre, string codigoGastos = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        if (string.IsNullOrWhiteSpace(rfc) || string.IsNullOrWhiteSpace(nombre)) return Ok(new { success = false, error = "Faltan RFC y nombre del proveedor." });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = $"{_baseUrl}/api/Contabilidad/alta-proveedor?contabDb={Uri.EscapeDataString(contabDb)}&rfc={Uri.EscapeDataString(rfc)}&nombre={Uri.EscapeDataString(nombre)}&codigoGastos={Uri.EscapeDataString(codigoGastos ?? "")}&commit=1";
            HttpResponseMessage resp = await httpClient.PostAsync(url, null);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Bridge de Contabilidad no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Unlike the bulk endpoint, dir and tipo are omitted when blank rather than defaulted, top
    /// defaults to 100, and soloPendientes is forwarded only when it equals 1.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/pendientes")]
    public async Task<IActionResult> ContabilidadPendientes(string contabDb, string dir = "", string tipo = "",
        int soloPendientes = 0, int top = 100)
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            using HttpClient httpClient = BridgeContab();
            string url = $"{_baseUrl}/api/Contabilidad/pendientes?contabDb={Uri.EscapeDataString(contabDb)}&top={top}";
            if (!string.IsNullOrWhiteSpace(dir)) url += "&dir=" + Uri.EscapeDataString(dir);
            if (!string.IsNullOrWhiteSpace(tipo)) url += "&tipo=" + Uri.EscapeDataString(tipo);
            if (soloPendientes == 1) url += "&soloPendientes=1";
            var respStr = await (await httpClient.GetAsync(url)).Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadPendientes: bridge no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Previews an entry. The optional lineas form field, when present, becomes the JSON body of
    /// the bridge call, and uuid and asiento are each included only when non-blank.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpPost("contabilidad/preview")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> ContabilidadPreview(string contabDb, string uuid = "", string asiento = "")
    {
        contabDb = await ContabDbActivaAsync();
        if (string.IsNullOrWhiteSpace(contabDb)) return Ok(new { success = false, error = ErrorContabDb() });
        try
        {
            string body = null;
            // Request.Form is read only after HasFormContentType, because reading it on a request
            // without a form content type throws InvalidOperationException.
            if (Request.HasFormContentType && Request.Form.ContainsKey("lineas"))
                body = Request.Form["lineas"].ToString();

            using HttpClient httpClient = BridgeContab();
            // The preview gets 45 seconds, with the same guarded Timeout setter as the other long
            // calls.
            try { httpClient.Timeout = TimeSpan.FromSeconds(45); } catch { }
            string url = $"{_baseUrl}/api/Contabilidad/preview-poliza?contabDb={Uri.EscapeDataString(contabDb)}";
            if (!string.IsNullOrWhiteSpace(uuid))    url += "&uuid=" + Uri.EscapeDataString(uuid);
            if (!string.IsNullOrWhiteSpace(asiento)) url += "&asiento=" + Uri.EscapeDataString(asiento);
            // A blank or absent lineas sends the POST with no content. A present value is passed
            // on as-is and labelled application/json without being parsed here.
            var content = string.IsNullOrWhiteSpace(body) ? null : new System.Net.Http.StringContent(body, System.Text.Encoding.UTF8, "application/json");
            HttpResponseMessage resp = await httpClient.PostAsync(url, content);
            string respStr = await resp.Content.ReadAsStringAsync();
            return Content(respStr, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadPreview: bridge no disponible");
            return Ok(new { success = false, error = "Bridge de Contabilidad no disponible." });
        }
    }

    /// <summary>
    /// Returns only an rfc property, with no success flag: the trimmed, upper-cased RFC of the
    /// current company, or "" when there is none or when any step throws.
    /// </summary>
    [Microsoft.AspNetCore.Authorization.Authorize(Policy = "Interno")]
    [EnlaceComercialPro.Filters.RequiresPermission("Contabilidad.Contabilizacion")]
    [HttpGet("contabilidad/rfc-activo")]
    public async Task<IActionResult> ContabilidadRfcActivo()
    {
        try
        {
            if (SinComercialContab())
            {
                // A null company yields an empty rfc rather than an error.
                var emp = await EmpresaContableActualAsync();
                return Ok(new { rfc = (emp?.Rfc ?? "").Trim().ToUpperInvariant() });
            }
            // Outside SinComercialContab mode, the RFC comes from EmpresaActiva.ObtenerRfcAsync
            // with _connectionString. A null result would make Trim throw, and the catch turns
            // that into an empty rfc.
            var activo = await EmpresaActiva.ObtenerRfcAsync(_connectionString);
            return Ok(new { rfc = activo.Trim().ToUpperInvariant() });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContabilidadRfcActivo: no se pudo leer el RFC activo");
            return Ok(new { rfc = "" });
        }
    }
}
