/*
 * Serves read-only attendance settings as JSON: payroll-role validation status, late-arrival alert
 * settings with staff counts, the bonus and discount rules applied when closing attendance, and
 * the rules for manual time entries. Each endpoint opens its own connection through Db() and reads
 * settings through the Cfg helpers. Every endpoint except the closing-rules one logs failures and
 * returns a generic 500.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using EnlaceComercialPro.Middleware;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Nomina.Controllers;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;

using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>
        /// Reports how far the payroll roles have been validated, along with when and by whom
        /// validation was recorded.
        /// </summary>
        [HttpGet("roles-estado")]
        public async Task<IActionResult> RolesEstado()
        {
            try
            {
                var nomina = await NominaAsync();
                // A missing or unresolved payroll company is answered with HTTP 200 and ok=false
                // rather than an error status, so callers must check the ok flag.
                if (nomina?.Resolved != true)
                    return Ok(new { ok = false, mensaje = "No hay empresa de nómina disponible." });
                using var db = Db();
                // The connection points at the payroll company's own database, while db stays on
                // the attendance side; both are handed to the role-status query.
                using var cn = new SqlConnection(nomina.ConnectionString);
                var roles = await NominaRolesConcepto.EstadoAsync(db, cn);
                // Both validation keys are fetched in one call; an absent key comes back as the
                // default (null) in the response.
                var valores = await CfgValoresAsync(db, new[] { CfgRolesValidadoEl, CfgRolesValidadoPor });
                return Ok(new
                {
                    ok = true,
                    empresa = nomina.Db,
                    roles,
                    validadoEl = valores.GetValueOrDefault(CfgRolesValidadoEl),
                    validadoPor = valores.GetValueOrDefault(CfgRolesValidadoPor),
                    pendientes = roles.Count(r => r.Editable && r.Estado == EstadoRolPendiente)
                });
            }
            catch (Exception ex)
            {
                // The exception goes only to the log, and the client receives a fixed message.
                _log.LogError(ex, "estado de roles asistencia");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error interno." });
            }
        }

        /// <summary>
        /// Returns the alert settings together with the number of active staff and staff with a
        /// PIN.
        /// </summary>
        [HttpGet("alertas")]
        public async Task<IActionResult> AlertasGet()
        {
            try
            {
                using var db = Db();
                // The local helper reads one configuration key per call, so the reads below run
                // one after another on the same connection.
                Task<string?> Val(string clave) => CfgValAsync(db, clave);
                var listo = await TablasAsistenciaListasAsync(db);
                // The alert counts as active only when the stored value equals CfgValorSi,
                // ignoring case; a missing value yields false.
                var alertaActiva = string.Equals(await Val(CfgAlertaActiva), CfgValorSi, StringComparison.OrdinalIgnoreCase);
                // A missing or non-numeric value such as "abc" falls back to AlertaMinPorDefecto.
                var alertaMin = int.TryParse(await Val(CfgAlertaMin), out var min) ? min : AlertaMinPorDefecto;
                var alertaDesde = await Val(CfgAlertaDesde) ?? AlertaDesdePorDefecto;
                var alertaHasta = await Val(CfgAlertaHasta) ?? AlertaHastaPorDefecto;
                var alertaCorreos = await Val(CfgAlertaCorreos) ?? "";
                var alertaWhatsapp = await Val(CfgAlertaWhatsapp) ?? "";
                var waActivo = string.Equals(await Val(CfgWhatsappActivo), CfgValorSi, StringComparison.OrdinalIgnoreCase);
                // Photo retention days becomes 0 when the value is missing or not an integer.
                var fotosDias = int.TryParse(await Val(CfgFotosDias), out var dias) ? dias : 0;
                var pinActivo = string.Equals(await Val(CfgPinActivo), CfgValorSi, StringComparison.OrdinalIgnoreCase);
                // PIN holders are counted only when the attendance tables are ready; otherwise 0
                // is reported. The active-staff count below is queried either way.
                var conPin = listo ? await ContarConPinAsync(db) : 0;
                var activos = await ContarActivosAsync(db);
                return Ok(new
                {
                    alertaActiva,
                    alertaMin,
                    alertaDesde,
                    alertaHasta,
                    alertaCorreos,
                    alertaWhatsapp,
                    waActivo,
                    fotosDias,
                    pinActivo,
                    conPin,
                    activos,
                    listo
                });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "configuración alertas asistencia");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error interno." });
            }
        }

        /// <summary>
        /// Returns the closing rules loaded by CfgCierreAsync as flat fields; the prima dominical
        /// concept is exposed under primaDomConcepto from CptPrimaDom.
        /// </summary>
        [HttpGet("configuracion")]
        public async Task<IActionResult> ConfiguracionGet()
        {
            using var db = Db();
            var c = await CfgCierreAsync(db);
            return Ok(new
            {
                puntMonto = c.PuntMonto,
                puntConcepto = c.PuntConcepto,
                puntTolerancia = c.PuntTolerancia,
                asisMonto = c.AsisMonto,
                asisConcepto = c.AsisConcepto,
                asisPct = c.AsisPct,
                puntPct = c.PuntPct,
                despMonto = c.DespMonto,
                despPct = c.DespPct,
                despConcepto = c.DespConcepto,
                despPierde = c.DespPierde,
                asisPierde = c.AsisPierde,
                retDescuenta = c.RetDescuenta,
                incompletaModo = c.IncompletaModo,
                primaDomActivo = c.PrimaDomActivo,
                primaDomPct = c.PrimaDomPct,
                primaDomConcepto = c.CptPrimaDom,
                salAntActivo = c.SalAntActivo,
                salAntTol = c.SalAntTol,
                salAntClave = c.SalAntClave,
                excComActivo = c.ExcComActivo,
                excComTol = c.ExcComTol,
                excComClave = c.ExcComClave
            });
        }

        
        /// <summary>
        /// Returns the manual-entry rules plus a "yo" block with the caller's own role flags and
        /// allowed days.
        /// </summary>
        [HttpGet("config-manual")]
        public async Task<IActionResult> ConfigManualGet()
        {
            try
            {
                // The connection is opened explicitly before CfgManualAsync runs; the other
                // endpoints leave opening to their helpers.
                using var db = Db(); await db.OpenAsync(); var c = await CfgManualAsync(db);
                return Ok(new
                {
                    autoriza = c.Autoriza,
                    quien = c.Quien,
                    propia = c.Propia,
                    dias = c.Dias,
                    masivo = c.Masivo,
                    motivos = c.Motivos,
                    comida = c.Comida,
                    yo = new
                    {
                        admin = EsAdminAsist(),
                        staff = EsStaffAsist(),
                        sinAutorizacion = SinAutorizacionManual(),
                        dias = DiasManual(c)
                    }
                });
            }
            catch (Exception ex) {
                // Failures are logged and answered with the same generic 500 body used by the
                // other endpoints.
                _log.LogError(ex, "error consultando config manual");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error interno." });
            }
        }
    }
}
