/*
 * Serves an employee's attendance record and activates a relay, and holds two helpers: one merges
 * payroll records into the record's justifications and one picks the work centres a user is
 * limited to. Acta depends on ArmarActaAsync to return either a finished failure result or HTML
 * plus a name, and PdfActaAsync decides whether the response is a PDF download or inline HTML.
 * RelayActivar looks up its services at request time, so either one may be absent.
 * InsertarArtefactosIncidenciasAsync reads the payroll database and the local EMPLEADOS table, and
 * changes the shared ContextoActa only in its last step.
 */
using System.Data;
using System.Linq;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers {
    public partial class AsistenciaController : ControllerBase {
        // GET /acta?id=..&desde=..&hasta=..
        [HttpGet("acta")]
        public async Task<IActionResult> Acta(int id, DateTime? desde, DateTime? hasta) {
            // Any exception from building or rendering is logged with the employee id and becomes
            // a 500 carrying only a generic message.
            try {
                // When falla is not null it is returned unchanged, and html and nombre are not
                // used.
                var (falla, html, nombre) = await PrepararActaFaltasAsync(id, desde, hasta);
                if (falla != null)
                    return falla;
                // When PdfActaAsync returns null, the same HTML is sent as the response body
                // instead of as a file download.
                var pdf = await PdfAsync(html); if (pdf != null)
                    return File(pdf, "application/pdf", NombreActa(nombre!, id));
                return Content(html!, "text/html; charset=utf-8");
            } catch (Exception ex) {
                _log.LogError(ex, nsj.dltz(32524), new object[]
                {
                    id
                });
                return StatusCode(500, new
                {
                    mensaje = nsj.dltz(12893)
                });
            }
        }
        // Relay WhatsApp + hot-reload. Sólo Asist.Admin.
        [HttpPost("relay/activar")]
        public async Task<IActionResult> RelayActivar([FromBody] RelayActivarDto d) {
            // The controller-level permission is not enough for this action: EsAdminAsist must
            // also pass, or the caller gets a 403.
            if (!EsAdminAsist())
                return StatusCode(403, new
            {
                mensaje = nsj.dltz(32525)
            });
            // GetService returns null when no relay is registered, so that case answers 503 rather
            // than failing.
            var relay = HttpContext.RequestServices.GetService<IWhatsAppRelay>();
            if (relay == null)
                return StatusCode(503, new
            {
                mensaje = nsj.dltz(32526)
            });
            // A null body passes a null key. The relay's pendiente flag is returned to the client
            // as requiereClave.
            var (ok, pendiente, mensaje) = await relay.ActivarAsync(d?.LicenseKey);
            if (!ok)
                return BadRequest(new
            {
                mensaje = mensaje ?? nsj.dltz(32527),
                requiereClave = pendiente
            });
            // The sync service is optional and is asked to synchronise only after a successful
            // activation.
            HttpContext.RequestServices.GetService<AsistenciaWaRelayService>()?.SincronizarPronto();
            _log.LogInformation(nsj.dltz(32528), Usuario);
            return Ok(new
            {
                ok = true,
                mensaje = nsj.dltz(32529) + relay.Numero + nsj.dltz(32530)
            });
        }
        // Antepone a los justificantes del contexto las incidencias de nómina del rango
        // cuyo tipo es un justificante conocido.
        private async Task InsertarArtefactosIncidenciasAsync(DateTime desde, DateTime hasta, SqlConnection db, ContextoGestion ctx) {
            // Any failure is logged and swallowed. Because the insert is the last step,
            // ctx.Justificantes is then left unchanged.
            try {
                var nomina = await NominaAsync();
                if (nomina == null || !nomina.Resolved)
                    return;
                using var dbNomina = new SqlConnection(nomina.ConnectionString);
                // The query range ends two days after hasta's date, so records just past the range
                // are also read.
                var cruds = await CrudsCons.Calificables(dbNomina, desde.Date, hasta.Date.AddDays(2));
                if (cruds.Count == 0)
                    return;
                var idx = await Servicios.Empleados.ResolverIndices(dbNomina);
                var claves = await Servicios.Empleados.ClavesExpediente(dbNomina);
                // When several entries share an Item2 key, the first one's Item1 is kept. Keys
                // compare ordinally, so case matters.
                var mapeo = claves.GroupBy(x => x.Item2, StringComparer.Ordinal)
                    .ToDictionary(g => g.Key, g => g.First().Item1, StringComparer.Ordinal);

                var ctIdx = new Dictionary<int, (int ExpId, int? Ct)>();
                // Only rows with PERSONAL=-1 and EMPLEADOBAJA=0 are linked. The identifying
                // columns are converted to text for matching.
                var vinculos = await db.QueryAsync<(int Id, string Num, string Emp, string Nif, string Tel, int? Ct)>(
                    "SELECT e.EXPEDIENTE, CONVERT(VARCHAR(40),e.EMPLOYEENUMBER) AS Num, e.EMPLOYEEID AS Emp, CONVERT(VARCHAR(40),e.TAXIDNUMBER) AS Nif, CONVERT(VARCHAR(40),e.MOBILEPHONE) AS Tel, e.CT AS Ct "
                    + "FROM EMPLEADOS e WHERE e.PERSONAL=-1 AND e.EMPLEADOBAJA=0");
                foreach (var v in vinculos) {
                    // Rows that ResolverExp cannot resolve, or whose result has no payroll
                    // mapping, are skipped.
                    var (id, _) = Servicios.Empleados.ResolverExp(idx, v.Num, v.Emp, v.Nif, v.Tel);
                    if (id != null && mapeo.TryGetValue(id, out var expId))
                        ctIdx.TryAdd(expId, (v.Id, v.Ct));
                }

                var justif = new List<JustRow>();
                foreach (var (expId, tipo, fecha) in cruds) {
                    // A record is dropped when its employee is unlinked or its tipo is not a key
                    // of TiposJustificante.
                    if (ctIdx.TryGetValue(expId, out var v) && TiposJustificante.ContainsKey(tipo))
                        justif.Add(new JustRow { Id = IdOrigenBritevex, ExpedienteId = v.ExpId, Tipo = tipo, FechaInicio = fecha, FechaFin = fecha, Estado = "Aprobado", CentroTrabajoId = v.Ct });
                }
                // Inserting at index 0 places the payroll entries ahead of the existing
                // justifications.
                ctx.Justificantes.InsertRange(0, justif);
            } catch (Exception ex) {
                _log.LogError(ex, nsj.dltz(32531));
            }
        }
        /// <summary>
        /// Returns null when _empleadoApp is positive, when RhCompleto is true, or when
        /// TablasIncidenciasAsync reports false. Otherwise it returns the user's work-centre ids
        /// from PlataformaAuditoria.
        /// </summary>
        private async Task<HashSet<int>?> _RestriccionAsync(IDbConnection db) {
            if (_empleadoApp > 0)
                return null;
            if (RhCompleto() || !await TablasIncidenciasAsync(db))
                return null;
            return await Datos.EncargadosDatos.CentrosDeAsync(db, Usuario);
        }
    }
}
