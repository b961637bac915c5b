/*
 * Lets each signed-in user read and save their start-tab flag and pinned tabs, keyed by the
 * numeric uid claim. Reads go through PestanasFijasServicio.Malla and Interpretar, and saves go
 * through Serializar and GuardarMalla, against the DefaultConnection database. Reading never fails
 * outwardly and falls back to the empty setup, while saving reports failure in its status and
 * body.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using static EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Configuración de la pestaña de inicio y las pestañas fijas del usuario.
    /// Cada uno edita las suyas.
    /// </summary>
    [ApiController]
    [Authorize]
    [Route("api/plataforma/pestanas-fijas")]
    public class PestanasFijasController : ControllerBase
    {
        private readonly IConfiguration _config;
        private readonly ILogger<PestanasFijasController> _log;

        public PestanasFijasController(IConfiguration config, ILogger<PestanasFijasController> log)
        {
            _config = config;
            _log = log;
        }

        /// <summary>
        /// True only when the uid claim exists, parses as an int and is above zero, so a missing
        /// claim, "abc" or "0" all count as no user.
        /// </summary>
        private bool Usuario(out int uid)
            => int.TryParse(User.FindFirst("uid")?.Value, out uid) && uid > 0;

        /// <summary>
        /// Returns null instead of the connection string when SqlCs.Pool reports true for it; Leer
        /// then answers with the empty setup and Guardar with 503.
        /// </summary>
        private string? Cs()
        {
            var cs = _config.GetConnectionString("DefaultConnection");
            return SqlCs.Pool(cs) ? null : cs;
        }

        /// <summary>Respuesta con la configuración y el máximo de pestañas.</summary>
        private static object Respuesta(Config c) => new
        {
            ok = true,
            max = 5,
            inicio = c.Inicio,
            pestanas = c.Lista.Select(p => new { u = p.U, t = p.T, i = p.I }),
        };

        /// <summary>
        /// Lee la configuración. Ante cualquier fallo responde con la configuración vacía.
        /// </summary>
        [HttpGet]
        public async Task<IActionResult> Leer()
        {
            // Without a valid uid the empty setup still comes back with status 200, so the client
            // always gets a usable shape.
            if (!Usuario(out var uid)) return Ok(Respuesta(PestanasFijasServicio.Interpretar(null)));
            try
            {
                var cs = Cs();
                if (cs is null) return Ok(Respuesta(PestanasFijasServicio.Interpretar(null)));
                // Malla fetches this user's stored data and Interpretar turns it into a Config;
                // Interpretar given null produces the empty setup used on every fallback path.
                var malla = await PestanasFijasServicio.Malla(cs, uid);
                return Ok(Respuesta(PestanasFijasServicio.Interpretar(malla)));
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "PestanasFijas.Leer");
                return Ok(Respuesta(PestanasFijasServicio.Interpretar(null)));
            }
        }

        public sealed class PestanaDto { public string? U { get; set; } public string? T { get; set; } public string? I { get; set; } }

        public sealed class GuardarDto
        {
            public bool Inicio { get; set; } = true;
            public List<PestanaDto>? Pestanas { get; set; }
        }

        [HttpPost]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] GuardarDto d)
        {
            if (!Usuario(out var uid)) return BadRequest(new { ok = false, mensaje = "Sesión no válida." });

            // Null body, list or entries are tolerated and missing fields become empty strings, so
            // {"u":"/x"} yields Pestana("/x", "", "").
            var lista = (d?.Pestanas ?? new()).Select(x => new Pestana(x?.U ?? "", x?.T ?? "", x?.I ?? "")).ToList();
            var datos = new Config(d?.Inicio ?? true, lista);

            try
            {
                var cs = Cs();
                if (cs is null) return StatusCode(StatusCodes.Status503ServiceUnavailable, new { ok = false, mensaje = "Configuración no disponible." });
                // A false result from GuardarMalla still answers 200 with ok false; only an
                // exception gives 500.
                var guardado = await PestanasFijasServicio.GuardarMalla(cs, uid, PestanasFijasServicio.Serializar(datos));
                // Echoes the data as submitted rather than re-reading it, and the list is not
                // trimmed to max here.
                return Ok(new
                {
                    ok = guardado,
                    mensaje = guardado ? "Cambios guardados." : "No se pudieron guardar los cambios.",
                    max = 5,
                    inicio = datos.Inicio,
                    pestanas = datos.Lista.Select(p => new { u = p.U, t = p.T, i = p.I }),
                });
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "PestanasFijas.Guardar");
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "No se pudieron guardar los cambios." });
            }
        }
    }
}
