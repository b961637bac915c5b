/*
 * Serves the JSON endpoints behind the CRM access-key page: listing keys along with the companies
 * a user may choose, issuing a key, and revoking one. Every endpoint first resolves the caller's
 * allowed companies with EmpresasPermitidas, where null means unrestricted. It then checks each
 * company through EmpresaPermitida, which trims the requested id and ignores case. The company
 * dropdown and the validity of a requested company both come from the bridge registry, while key
 * storage, creation and revocation go through the key service. For restricted users, listing and
 * revoking filter the service's full key list in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Gestión de múltiples llaves de API por empresa (feed de solo
    /// lectura para OtraApp, también multi-empresa). Reutiliza la página
    /// Configuracion/Crm y su pestaña. Versiona/escalable: varias llaves por
    /// empresa con etiqueta e hitos básicos de uso (listar/crear/revocar).
    /// </summary>
    [Route("Crm/ApiKeys")]
    [Authorize(Policy = "Crm.ConfiguracionRead")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CrmConfiguracion.ApiKeys")]
    public class ApiKeysController : Controller
    {
        private readonly IApiKeyService _svc;
        // Reutilizamos el registro de bridges del CRM (el mismo que define el
        // dropdown de empresas) en vez de crear otra fuente de verdad.
        private readonly BridgePoolRegistry _registry;
        public ApiKeysController(IApiKeyService svc, BridgePoolRegistry registry) { _svc = svc; _registry = registry; }

        // Scoping de llaves CRM. El listado mata el bypass que devolvía
        // TODAS las llaves aunque el usuario sólo tuviera acceso a una empresa.
        // Modelo (el mismo de todo el CRM, ver FxServicesController.EmpresaPermitida):
        //   admin_global/admin/Administrador → null = acceso a TODAS;
        //   resto → lista de EmpresaId de sus claims (Empresa.Modificar).
        private List<string>? EmpresasPermitidas()
        {
            if (User.IsInRole("admin_global") || User.IsInRole("admin") || User.IsInRole("Administrador"))
                return null;
            // Non-admins get their company ids from the pipe-separated Empresa.Modificar claim, so
            // " A|B||c " yields ["A","B","c"]; a missing claim yields an empty list, which denies
            // every company rather than granting all.
            return (User.FindFirst("Empresa.Modificar")?.Value ?? "")
                .Split('|', StringSplitOptions.RemoveEmptyEntries)
                .Select(x => x.Trim())
                .ToList();
        }

        // null ⇒ acceso a todas; empresa vacía con lista acotada ⇒ sin acceso.
        private static bool EmpresaPermitida(List<string>? permitidas, string? empresaId)
            => permitidas == null
                || (!string.IsNullOrWhiteSpace(empresaId)
                    && permitidas.Contains(empresaId.Trim(), StringComparer.OrdinalIgnoreCase));

        [HttpGet("")]
        public IActionResult Index() => View();

        [HttpGet("api/list")]
        public async Task<IActionResult> Listar()
        {
            // Dropdown instancias: los mismos bridges que /Bridge/Instances.
            // El listado de bridges también se scopea a las empresas
            // que el usuario ve (antes mandaba TODAS las instancias aunque el usuario
            // sólo tuviera una empresa, y el front había dejado de filtrarlas).
            var permitidas = EmpresasPermitidas();
            string[] empresas;
            try
            {
                // Blank company ids are dropped before the scope check, so registry entries
                // without a company never reach the dropdown.
                empresas = _registry.GetAll()
                    .Select(e => e.EmpresaId)
                    .Where(x => !string.IsNullOrWhiteSpace(x))
                    .Where(x => EmpresaPermitida(permitidas, x))
                    .ToArray();
            }
            catch
            {
                // A registry failure only empties the dropdown; the key list below is still
                // returned.
                empresas = Array.Empty<string>();
            }

            var items = await _svc.ListarAsync();
            // Admins, with a null list, receive every key unfiltered; other users keep only keys
            // whose company is in their claim, ignoring case.
            if (permitidas != null)
                items = items.Where(k => EmpresaPermitida(permitidas, k.EmpresaId)).ToList();
            return Json(new { ok = true, rows = items, empresas });
        }

        public class CrearReq { public string? Nombre { get; set; } public string? EmpresaId { get; set; } public string? Scopes { get; set; } }

        [HttpPost("api/crear")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Crear([FromBody] CrearReq req)
        {
            // An anonymous caller is refused before the request body is examined.
            if (!(User.Identity?.IsAuthenticated ?? false)) return Forbid();
            if (string.IsNullOrWhiteSpace(req?.Nombre)) return BadRequest(new { ok = false, error = "Nombre es obligatorio." });
            // Gate de empresa antes de emitir la llave (rol = sólo facilidad;
            // la invariante real vive en este bloque).
            if (!EmpresaPermitida(EmpresasPermitidas(), req?.EmpresaId)) return Forbid();
            // La llave debe pertenecer a una instancia del registro de bridges,
            // no basta con "no vacía".
            if (string.IsNullOrWhiteSpace(req?.EmpresaId)
                || !_registry.GetAll().Any(e => string.Equals(e.EmpresaId, req.EmpresaId.Trim(), StringComparison.OrdinalIgnoreCase)))
                return BadRequest(new { ok = false, error = "La instancia seleccionada no es válida." });

            // Scopes default to "clientes+ventas" when omitted, the name is trimmed, and the
            // creator is recorded as the identity name or an empty string.
            var (id, key, prefix) = await _svc.CrearAsync(
                req.EmpresaId, req.Nombre.Trim(),
                req.Scopes ?? "clientes+ventas", User.Identity?.Name ?? "");
            // The plain key appears only in this response, together with its id and prefix, which
            // is why the notice tells the user to copy it now.
            return Json(new { ok = true, idApiKey = id, key, prefix,
                aviso = "Llave creada. Cópiala ahora: solo se muestra una vez." });
        }

        [HttpPost("api/{id:int}/revocar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Revocar(int id)
        {
            if (!(User.Identity?.IsAuthenticated ?? false)) return Forbid();
            // Un usuario acotado sólo revoca llaves de SUS empresas.
            var permitidas = EmpresasPermitidas();
            // Admins skip the lookup and revoke any id directly; restricted users must first find
            // the id among all listed keys.
            if (permitidas != null)
            {
                var k = (await _svc.ListarAsync()).FirstOrDefault(x => x.IdApiKey == id);
                // An unknown id and a key belonging to another company both return Forbid, so a
                // restricted user cannot tell them apart.
                if (k == null || !EmpresaPermitida(permitidas, k.EmpresaId)) return Forbid();
            }
            var ok = await _svc.RevocarAsync(id);
            // ok carries the service result, so an id the service did not revoke returns ok false
            // rather than an error status.
            return Json(new { ok });
        }
    }
}
