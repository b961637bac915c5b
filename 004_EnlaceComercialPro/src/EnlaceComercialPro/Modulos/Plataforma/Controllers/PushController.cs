/*
 * Lets a signed-in user fetch the VAPID public key, register a browser push subscription under
 * their identity name, and send a test notification to themselves, all through IPushService. Under
 * Web Push, that key is what a browser needs to create the subscription it posts to subscribe.
 * Both POST actions require an antiforgery token.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Route("api/push")]
    [Authorize]
    public class PushController : Controller
    {
        private readonly IPushService _svc;
        public PushController(IPushService svc) { _svc = svc; }

        /// <summary>
        /// Falls back to an empty string when the identity has no name, and Subscribe treats that
        /// as forbidden.
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "";

        [HttpGet("vapid")]
        public async Task<IActionResult> Vapid()
            => Json(new { ok = true, publicKey = await _svc.GetVapidPublicKeyAsync() });

        [HttpPost("subscribe")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Subscribe([FromBody] SubReq req)
        {
            if (string.IsNullOrWhiteSpace(Usuario())) return Forbid();
            // Also rejects a null body or a missing keys object, because the null-conditional
            // chain yields null and IsNullOrWhiteSpace rejects it.
            if (string.IsNullOrWhiteSpace(req?.Endpoint) || string.IsNullOrWhiteSpace(req?.Keys?.P256dh) || string.IsNullOrWhiteSpace(req?.Keys?.Auth))
                return BadRequest(new { ok = false, error = "subscripción inválida" });
            await _svc.GuardarSubscripcionAsync(Usuario(), req.Endpoint, req.Keys.P256dh, req.Keys.Auth);
            return Json(new { ok = true });
        }

        [HttpPost("test")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Test()
        {
            var (ok, msg) = await _svc.EnviarAsync(Usuario(), "Enlace — notificaciones",
                "Notificaciones activas en este equipo.", "/api/EnlaceComercialPro/Seguridad");
            // Passes the service's tuple straight through, so error carries whatever message came
            // back alongside ok.
            return Json(new { ok, error = msg });
        }

        /// <summary>
        /// Shaped like a browser PushSubscription in JSON: an endpoint plus keys.p256dh and
        /// keys.auth.
        /// </summary>
        public class SubReq
        {
            public string Endpoint { get; set; }
            public KeysDto Keys { get; set; }
            public class KeysDto { public string P256dh { get; set; } public string Auth { get; set; } }
        }
    }
}
