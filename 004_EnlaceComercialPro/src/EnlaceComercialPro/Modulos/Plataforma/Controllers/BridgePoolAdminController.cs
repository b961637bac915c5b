/*
 * Exposes the admin endpoints for the shared pool of company databases. Each action makes one call
 * to BridgePoolAdminServicio and returns the result with 200 OK, and the controller keeps no state
 * of its own. The two reads are GETs. The three actions that change the pool are POSTs that take a
 * JSON body and require an antiforgery token.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// A caller holding any one of the three listed roles is let through, and this check applies to
    /// every action in the controller.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ApiController]
    [Route("api/admin/bridge-pool")]
    [System.Reflection.Obfuscation(Exclude = true, ApplyToMembers = false)]
    public class BridgePoolAdminController : ControllerBase
    {
        private readonly BridgePoolAdminServicio _svc;
        public BridgePoolAdminController(BridgePoolAdminServicio svc) { _svc = svc; }

        [HttpGet("pool")]
        [NonAction]
        public async Task<IActionResult> GetPool()
        {
            var list = await _svc.PoolAsync(); return Ok(list);
        }

        [HttpGet("disponibles")]
        public async Task<IActionResult> Disponibles([FromServices] IEmpresaDiscoveryService disc)
        {
            var list = await _svc.DisponiblesAsync(disc); return Ok(list);
        }

        [HttpPost("reprovision-schema")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ReprovisionSchema([FromBody] ReprovisionRequest req)
        {
            var r = await _svc.ReprovisionarAsync(req); return Ok(r);
        }

        [HttpPost("add-empresa")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> AddEmpresa([FromBody] AddEmpresaRequest req)
        {
            // The caller's identity name is passed to the service as the acting user; when no name
            // is present, the literal "admin" is passed instead.
            var r = await _svc.AgregarAsync(req, User?.Identity?.Name ?? "admin"); return Ok(r);
        }

        [HttpPost("remove-empresa")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> RemoveEmpresa([FromBody] RemoveEmpresaRequest req)
        {
            var r = await _svc.QuitarAsync(req, User?.Identity?.Name ?? "admin"); return Ok(r);
        }
    }
}
