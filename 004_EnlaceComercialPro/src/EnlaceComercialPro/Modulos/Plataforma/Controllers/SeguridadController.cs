/*
 * Exposes JSON views of the security reputation store and the watchdog log to SuperAdmin or
 * Administrador users. Each action first calls SinPermiso, which returns null to let the request
 * through or a ready 403 result to return. Row counts are capped before they reach the store or
 * the log.
 */
using System.Linq;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Shield;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Authorize]
    [Route("api/seguridad")]
    [ApiController]
    public class SeguridadController : ControllerBase
    {
        private readonly ISecurityReputationStore _store;
        private readonly Microsoft.Extensions.Configuration.IConfiguration _cfg;
        public SeguridadController(ISecurityReputationStore store, Microsoft.Extensions.Configuration.IConfiguration cfg)
        { _store = store; _cfg = cfg; }

        private IActionResult SinPermiso()
            => (User.IsInRole("SuperAdmin") || User.IsInRole("Administrador")) ? null
               : StatusCode(403, new { error = "forbidden", message = "no autorizado" });

        [HttpGet("watchdog-top")]
        public IActionResult WatchdogTop([FromQuery] int n = 50)
        {
            var deny = SinPermiso(); if (deny != null) return deny;
            var top = _store.Top(System.Math.Min(n, 200))
                .Select(r => new { ip = r.Ip, score = r.Violaciones, senal = r.UltimaRegla, utc = r.UltimaVez });
            return Ok(new { ok = true, rows = top });
        }

        [HttpGet("watchdog-candidatas")]
        public IActionResult WatchdogCandidatas([FromQuery] int n = 50)
        {
            var deny = SinPermiso(); if (deny != null) return deny;
            // A missing or non-numeric Umbral setting gives a threshold of 5. Regla is only echoed
            // back as modo and does not filter anything.
            int umbral = int.TryParse(_cfg["Shield:Firewall:AutoBloqueo:Umbral"], out var u) ? u : 5;
            string regla = _cfg["Shield:Firewall:AutoBloqueo:Regla"] ?? "anomalia_conexiones";
            // The threshold filter runs after Top, so candidates come only from the rows Top
            // returns: with n=50, an IP outside those 50 rows is not listed even if its count
            // reaches umbral.
            var cand = _store.Top(System.Math.Min(n, 200))
                .Where(r => r.Violaciones >= umbral)
                .Select(r => new { ip = r.Ip, score = r.Violaciones, senal = r.UltimaRegla, confianza = r.UltimaRegla ?? "n/d", utc = r.UltimaVez });
            return Ok(new { ok = true, modo = regla, umbral, rows = cand });
        }

        [HttpGet("eventos")]
        public IActionResult Eventos([FromQuery] int max = 200)
            => SinPermiso() ?? Ok(new { ok = true, rows = BitacoraSeguridad.EventosWatchdog(System.Math.Min(max, 500)) });
    }
}
