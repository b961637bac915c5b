/*
 * Handles three POST endpoints that validate a JSON body, write key/value settings through
 * Cfg.GuardarAsync, and reply with an ok flag and a mensaje. Bad input gets a 400 and any
 * exception gets a logged 500. The face and zone endpoints open a connection and check their table
 * before writing, returning SinTabla() if it is missing. The location endpoint only asks the relay
 * service, when registered, to resync after saving.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Text.Json;
using EnlaceComercialPro;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        [HttpPost("config-rostro")]
        public async Task<IActionResult> GuardarConfigRostro([FromBody] CfgRostroDto? d)
        {
            // A null body is rejected before d is read; both Umbral limits are inclusive.
            if (d == null || d.Umbral < Umbral.Minimo || d.Umbral > Umbral.Maximo)
                return BadRequest(new { mensaje = "Datos incorrectos. Revisa la tolerancia." });
            // Only switching the camera on needs the extra permission; switching it off is allowed
            // to anyone who passes the class-level attributes.
            if (d.Activo && !EnlaceComercialPro.Helpers.PermisoClaims.TienePermiso(User, PermUso))
                return BadRequest(new { mensaje = "No tienes permiso para activar la cámara." });
            try
            {
                using var conn = Db(); await conn.OpenAsync();
                if (!await TablaRostroAsync(conn)) return SinTabla();

                // The stored Activo value is read before anything is written so the step below can
                // tell an off-to-on change from a re-save.
                var act = await Cfg.Texto(conn, Activo, 30);
                var u = new Dictionary<string, string> {
                    [Activo] = d.Activo ? Si : No,
                    [UmbralKey] = d.Umbral.ToString(Fmt, Inv)
                };
                // The activation timestamp is added only when turning on from a stored value other
                // than Si. For example, if act is No and d.Activo is true, the current UTC time
                // goes into the same write. Re-saving an already active config keeps the earlier
                // timestamp.
                if (d.Activo && act != Si) u[ActSesonKey] = DateTime.UtcNow.ToString(FmtT, Inv);
                // One call writes every entry in the dictionary, including the optional timestamp.
                await Cfg.GuardarAsync(conn, u);
                return Ok(new { ok = true,
                    mensaje = d.Activo ? "Huellas activadas. En cada persona rellena 'Huella de empezar sesión'."
                        : "Huellas desactivadas (las huellas no se han borrado)." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "config-rostro");
                return StatusCode(500, new { mensaje = "Error en el servidor." });
            }
        }

        // ═══════════════════════════════════════════════════════════════════
        //  GEOLOCALIZACIÓN
        //  Configuración técnica de la captura de dónde está la persona al
        //  fichar. Mismo patrón que la configuración técnica del rostro:
        //  interruptor grande + parámetros que rara vez tocarás.
        // ═══════════════════════════════════════════════════════════════════

        [HttpPost("config-geo")]
        public async Task<IActionResult> GuardarConfigGeo([FromBody] CfgWaDto? d)
        {
            // Every limit is inclusive and any single failure rejects the whole request without
            // writing. For example, RecMin 4 is refused and 5 is accepted.
            if (d == null || d.Minutos < 1 || d.Minutos > Clock.HoursInDay ||
                d.Radio < Cl.RadioMin || d.Radio > Cl.RadioMax ||
                d.PrecisionMax < Cl.PrecisionMinMax || d.PrecisionMax > Cl.PrecisionMaxMax ||
                d.RecMin < 5 || d.RecMin > Cl.RecMesMax)
                return BadRequest(new { mensaje = "Datos incorrectos." });
            try
            {
                using var conn = Db();
                // Each key is the CfgRec prefix joined to a suffix. Flags are stored as Si or No
                // and numbers as their plain ToString text.
                var u = new Dictionary<string, string> {
                    [CfgRec + Kact] = d.Activo ? Si : No,
                    [CfgRec + Kmin] = d.Minutos.ToString(),
                    [CfgRec + Krad] = d.Radio.ToString(),
                    [CfgRec + Kprec] = d.PrecisionMax.ToString(),
                    [CfgRec + Kbloq] = d.GeoBloquear ? Si : No,
                    [CfgRec + Kobligatorio] = d.GpsObligatorio ? Si : No,
                    [CfgRec + Kr_act] = d.RecActivo ? Si : No,
                    [CfgRec + Kr_min] = d.RecMin.ToString(),
                };
                await Cfg.GuardarAsync(conn, u);
                // La hebra se entera ya: desde aquí coge el radio de protección
                // y la zona autorizada sin esperar al siguiente ciclo.
                HttpContext.RequestServices.GetService<AsistenciaWaRelayService>()?.SincronizarPronto();
                return Ok(new { ok = true, mensaje = d.Activo ? "Captura de localización activada." : "Captura de localización desactivada." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "config-geo");
                return StatusCode(500, new { mensaje = "Error en el servidor." });
            }
        }

        // ═══════════════════════════════════════════════════════════════════
        //  ZONAS AUTORIZADAS
        // ═══════════════════════════════════════════════════════════════════

        [HttpPost("zona-autorizada")]
        public async Task<IActionResult> ZonaAutorizada([FromBody] ZonaDto? d)
        {
            // A null body or null Zona becomes an empty string. After trimming, an empty value
            // means clearing the stored date.
            var z = (d?.Zona ?? "").Trim();
            if (!Af.ZonaOk(z)) return BadRequest(new { mensaje = "Indica una fecha válida (AAAA-MM-DD) o deja el campo vacío." });
            try
            {
                using var conn = Db(); await conn.OpenAsync();
                if (!await TablaContiendaAsync(conn)) return SinTabla();   // sin migración no se puede guardar la fecha
                // An empty z is written as well, which is how the date is removed.
                await Cfg.GuardarAsync(conn, Zona1, z);
                // Logs "sin fecha" instead of an empty value so a cleared date stays visible in
                // the log.
                _log.LogInformation("[Huella] Zona autorizada de verano {U}: {Dia}", Usuario, (z.Length > 0 ? z : "sin fecha"));
                // When z is empty, horaEmpresa is an empty string and the message reports
                // automatic mode. Otherwise z is parsed twice and shown as dd/MM/yyyy.
                return Ok(new { ok = true, horaEmpresa = z.Length > 0 ? $"{DateTime.Parse(z):dd/MM/yyyy}" : "",
                    mensaje = z.Length > 0 ? $"Zona autorizada hasta el {DateTime.Parse(z):dd/MM/yyyy}. Las fichadas de las personas de esta zona NO se sustituyen automáticamente (pueden seguir usando la hoja de Cambiar horario)." : "Sin fecha de zona autorizada. Verano/invierno vuelve a estar automatizado." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "zona-autorizada");
                return StatusCode(500, new { mensaje = "Error en el servidor." });
            }
        }
    }
}
