/*
 * Serves the payroll module's endpoints for the payroll company selected in the session, and every
 * data action first requires that company to be resolved. Periods, employees, employee records and
 * receipts are read through the repository, while receipt HTML and PDF come from the receipt
 * service, with the PDF route falling back to HTML. Preview and stamping both build the CFDI
 * through the same builder. Preview prepends a diagnostic comment; stamping checks validity, takes
 * a per-receipt lock on its own SQL connection, rechecks for a prior stamp on that connection,
 * calls the SACI client, stores only real stamps and releases the lock last.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using SynoBex.Modulos.Nomina.Servicios;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

/// <summary>
/// Módulo NÓMINAS del Enlace SDK — consulta de empleados, períodos y recibos
/// sobre la base de la empresa de nómina en sesión, vista previa del CFDI 4.0
/// de nómina y timbrado a través del SACI.
/// Permiso: Nomina.Consulta.
/// </summary>
[Authorize(Policy = "Interno")]
[Route("nomina/consulta")]
[RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("Nomina.Consulta")]
public class NominasSDKController : Controller
{
    /// <summary>
    /// Shared 400 message returned by every data action when the session has no resolved payroll
    /// company.
    /// </summary>
    private const string ERR_NO_SELECCION = "no hay empresa de nómina seleccionada";

    /// <summary>
    /// _tenant supplies Resolved, Db and ConnectionString; Db also keys the stamping lock and the
    /// SACI session, and ConnectionString feeds Cpq.
    /// </summary>
    private readonly NominaRepository _repo;
    private readonly INominaCompanyContext _tenant;
    private readonly ReciboNominaPdfService _reciboPdf;
    private readonly CfdiNominaXmlBuilder _cfdi;
    private readonly SaciTimbradoClient _saci;
    private readonly NominaSchemaProvisioner _provisioner;
    private readonly ILogger<NominasSDKController> _log;

    public NominasSDKController(
        NominaRepository repo,
        INominaCompanyContext tenant,
        ReciboNominaPdfService reciboPdf,
        CfdiNominaXmlBuilder cfdi,
        SaciTimbradoClient saci,
        NominaSchemaProvisioner provisioner,
        ILogger<NominasSDKController> log)
    {
        _repo = repo;
        _tenant = tenant;
        _reciboPdf = reciboPdf;
        _cfdi = cfdi;
        _saci = saci;
        _provisioner = provisioner;
        _log = log;
    }

    /// <summary>Vista HTML del módulo NÓMINAS.</summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Subtitulo"] = "Módulo NÓMINAS (SDK-WEB)";
        return View("~/Modulos/Nomina/Views/NominasSDK/Index.cshtml");
    }

    /// <summary>Períodos de nómina.</summary>
    [HttpGet("periodos")]
    public async Task<IActionResult> Periodos()
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        var periodos = await _repo.GetPeriodosAsync();
        return Json(periodos);
    }

    /// <summary>Empleados, opcionalmente filtrados por estado.</summary>
    [HttpGet("empleados")]
    public async Task<IActionResult> Empleados(string? estado)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        // A blank or whitespace estado becomes null, so only a non-blank value reaches the
        // repository as a filter.
        var empleados = await _repo.GetEmpleadosAsync(string.IsNullOrWhiteSpace(estado) ? null : estado);
        return Json(empleados);
    }

    /// <summary>
    /// Detalle del expediente de un empleado, más una simulación del salario
    /// base de cotización a partir de su antigüedad, comparada con el valor
    /// almacenado. Solo lectura.
    /// </summary>
    [HttpGet("empleado")]
    public async Task<IActionResult> Empleado(string cod)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });
        var d = await _repo.GetEmpleadoDetalleAsync(cod);
        // A null detail is answered with a bare 404 before any seniority arithmetic runs.
        if (d is null) return NotFound();

        // Antigüedad en años completos, contada desde el alta o el reingreso.
        var aniosAnt = 0;
        // Estado must equal "BAJA" exactly (ordinal, case-sensitive); that test alone chooses
        // whether FechaReingreso or FechaAlta is the seniority reference date.
        var baja = string.Equals(d.Estado, "BAJA");
        var refAntig = baja ? d.FechaReingreso : d.FechaAlta;
        // An unparseable or null date leaves seniority at 0, and a future date is clamped to 0 by
        // Max. Example: 400 days / 365.2425 ≈ 1.095, floored to 1 full year.
        if (System.DateTime.TryParse(refAntig, out var fIngreso))
            aniosAnt = System.Math.Max(0, (int)System.Math.Floor((System.DateTime.Today - fIngreso).TotalDays / 365.2425));
        // The bonus days, vacation days and premium percent come from seniority alone and feed
        // both the integration factor and the computed SBC, so both reflect the same year count.
        var (diasAg, diasVac, primaVacPct) = NominaSbc.DiasPrestacionesPorAntiguedad(aniosAnt);
        var factor = NominaSbc.FactorIntegracion(diasAg, diasVac, primaVacPct);
        var sbcCalculado = NominaSbc.Sbc(d.SueldoDiario, diasAg, diasVac, primaVacPct);
        // Factor implícito en lo almacenado: salario integrado / salario diario.
        var factorAlmacenado = d.SueldoDiario > 0 ? System.Math.Round(d.SueldoIntegrado / d.SueldoDiario, 6) : 0m;

        // factorAlmacenado is 0 when SueldoDiario is not positive, which avoids dividing by zero;
        // e.g. 315.00 / 300.00 gives 1.05. coincide compares both SBC values rounded to two
        // decimals, so 315.004 and 314.996 both become 315.00 and count as a match.
        return Json(new
        {
            empleado = d,
            sbc = new
            {
                sueldoDiario = d.SueldoDiario,
                sbcAlmacenado = System.Math.Round(d.SueldoIntegrado, 2),
                factorAlmacenado,
                simulacion = new
                {
                    aniosAntiguedad = aniosAnt,
                    diasAguinaldo = diasAg,
                    diasVacaciones = diasVac,
                    primaPct = primaVacPct,
                    factor = System.Math.Round(factor, 6),
                    sbcCalculado,
                    coincide = System.Math.Round(sbcCalculado, 2) == System.Math.Round(d.SueldoIntegrado, 2),
                },
            },
        });
    }

    /// <summary>
    /// Recibo de nómina de un empleado en un período, con todos sus conceptos.
    /// Solo lectura.
    /// </summary>
    [HttpGet("recibo")]
    public async Task<IActionResult> Recibo(string cod, int ej, int np, int tp)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });
        // ej, np and tp pass through unchecked; a null receipt becomes 404.
        var r = await _repo.GetReciboAsync(cod, ej, np, tp);
        return r is null ? NotFound() : Json(r);
    }

    /// <summary>
    /// Recibo de nómina como PDF imprimible: mismo HTML que /recibo-html,
    /// convertido a PDF. Si el PDF no está disponible se devuelve el HTML.
    /// </summary>
    [HttpGet("recibo-pdf")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> ReciboPdf(string cod, int ej, int np, int tp)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });
        string? html;
        // Any exception from HTML generation becomes a 503 with a fixed message; null or empty
        // HTML is answered with 404.
        try { html = await _reciboPdf.GenerarHtmlAsync(cod, ej, np, tp); }
        catch { return StatusCode(503, new { error = "El HTML del recibo de nómina no está disponible; consulta el log del servidor." }); }
        if (string.IsNullOrEmpty(html)) return NotFound();

        // The same HTML string is converted; a null or empty PDF makes the action return that HTML
        // instead, so the caller still gets a printable receipt.
        var pdf = await _reciboPdf.GenerarPdfDesdeHtmlAsync(html);
        if (pdf is null || pdf.Length == 0) return Content(html, "text/html; charset=utf-8");
        // The download name is built from cod, ej and np; tp does not take part in it.
        return File(pdf, "application/pdf", ReciboNominaPdfService.NombreArchivo(cod, ej, np));
    }

    /// <summary>
    /// Recibo de nómina como representación impresa (HTML). Solo lectura.
    /// </summary>
    [HttpGet("recibo-html")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> ReciboHtml(string cod, int ej, int np, int tp)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });
        string? html;
        // Same generation and error mapping as the PDF route, returning the HTML directly without
        // attempting conversion.
        try { html = await _reciboPdf.GenerarHtmlAsync(cod, ej, np, tp); }
        catch { return StatusCode(503, new { error = "El HTML del recibo de nómina no está disponible; consulta el log del servidor." }); }
        if (string.IsNullOrEmpty(html)) return NotFound();
        return Content(html, "text/html; charset=utf-8");
    }

    /// <summary>
    /// Conexión SQL Server directa a la base de la empresa de nómina en sesión,
    /// con la cadena de conexión de la empresa tal como está configurada.
    /// </summary>
    private SqlConnection Cpq() => new(_tenant.ConnectionString);

    /// <summary>
    /// Construye el CFDI 4.0 de Nómina del recibo y lo devuelve como XML con un
    /// diagnóstico de validación al inicio. No timbra ni escribe en la base.
    /// </summary>
    [HttpGet("cfdi-preview")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> CfdiPreview(string cod, int ej, int np, int tp)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });

        CfdiNominaResultado r;
        try
        {
            // Builder exceptions are logged and mapped to 503; a result with empty Xml is a 404
            // carrying the error and warning lists.
            r = await _cfdi.ConstruirAsync(cod, ej, np, tp);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error construyendo CFDI 4.0 de nómina");
            return StatusCode(503, new { error = "Error construyendo el CFDI 4.0 de nómina; consulta el log del servidor." });
        }

        if (string.IsNullOrEmpty(r.Xml))
            return NotFound(new { error = "No se pudo construir el CFDI.", errores = r.Errores, advertencias = r.Advertencias });

        // Diagnóstico estructurado: conteos en encabezados y detalle como
        // comentario al inicio del XML.
        Response.Headers["X-Cfdi-Errores"] = r.Errores.Count.ToString();
        Response.Headers["X-Cfdi-Advertencias"] = r.Advertencias.Count.ToString();
        // Counts and validity are exposed as headers so a client can read them without parsing the
        // comment; validity is sent as "1" or "0".
        Response.Headers["X-Cfdi-Valido"] = r.Valido ? "1" : "0";
        // The XML is returned even when Valido is false; the preview never rejects, it only
        // reports.
        return Content(ConDiagnostico(r), "text/xml; charset=utf-8");
    }

    /// <summary>
    /// Diagnóstico que la vista de nómina lee como texto: estatus, errores y
    /// advertencias del CfdiNominaResultado en un comentario XML antes del XML
    /// original sin tocar.
    /// </summary>
    private static string ConDiagnostico(CfdiNominaResultado r)
    {
        // A null Xml is treated as empty, so only the diagnostic comment is returned.
        var xml = r.Xml ?? string.Empty;
        // When the XML opens with a comment and "-->" is found, the text is split at finInicio + 2
        // and the diagnostic inserted there, with leading CR/LF of the remainder trimmed;
        // otherwise the diagnostic simply precedes the XML.
        if (xml.StartsWith("<!--", StringComparison.Ordinal))
        {
            var finInicio = xml.IndexOf("-->", StringComparison.Ordinal);
            if (finInicio > 0)
            {
                var corte = finInicio + 2;
                return xml[..corte] + "\n" + EncabezadoValidacion(r) + xml[corte..].TrimStart('\r', '\n');
            }
        }
        return EncabezadoValidacion(r) + xml;
    }

    /// <summary>
    /// Timbra un recibo de nómina a través del SACI. <c>demo=true</c> es el
    /// default; con <c>demo=false</c> exige que el SACI permita el timbrado
    /// real y que haya credenciales del emisor. Rechaza si ya está timbrado.
    /// </summary>
    [HttpPost("timbrar")]
    [EnableRateLimiting("HeavyOpPolicy")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Timbrar(string cod, int ej, int np, int tp, bool demo = true)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (string.IsNullOrWhiteSpace(cod)) return BadRequest(new { error = "código de empleado requerido" });

        CfdiNominaResultado r;
        try
        {
            // Same build and 503 mapping as the preview, logged under a distinct message.
            r = await _cfdi.ConstruirAsync(cod, ej, np, tp);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error construyendo CFDI 4.0 de nómina (timbrado)");
            return StatusCode(503, new { error = "Error construyendo el CFDI 4.0 de nómina; consulta el log del servidor." });
        }

        // Unlike the preview, an empty Xml here is a 400 carrying only the error list.
        if (string.IsNullOrEmpty(r.Xml))
            return BadRequest(new { error = "No se pudo construir el CFDI.", errores = r.Errores });

        // Timbrado real: el SACI debe permitirlo y el emisor debe tener credenciales.
        if (!demo)
        {
            // Checked only for demo=false and before the validity check, so a real stamp is
            // refused in this environment whatever the CFDI's state.
            if (!_saci.PermiteTimbradoReal || !_saci.HayCredencialesReales(r.RfcEmisor))
                return BadRequest(new { error = "El SACI no acepta timbrado de nómina real en este entorno (faltan los MD 'dev' y los CSD configurados, o UAT lo prohíbe)." });
        }

        // An invalid CFDI is never sent to the SACI, in demo or real mode.
        if (!r.Valido)
            return BadRequest(new { error = "El CFDI 4.0 de nómina no pasó la validación estructural; no se envió a timbrar.", errores = r.Errores, advertencias = r.Advertencias });

        // With the SACI disabled, the prior-stamp check still runs on its own connection, and the
        // success payload reports demo=true and llamoAlPac=false whatever the demo argument was.
        if (!_saci.Habilitado)
        {
            var vencido = await YaTimbradoAsync(r, demo);
            if (vencido is not null) return vencido;
            return Json(new
            {
                ok = true, demo = true,
                modo = "CFDI de nómina construido y validado, pero el SACI no está habilitado para timbrar. Esqueleto listo.",
                llamoAlPac = false,
                totales = new { r.SubTotal, r.Total, r.TotalPercepciones, r.TotalDeducciones, r.TotalOtrosPagos },
                advertencias = r.Advertencias, xmlLongitud = r.Xml.Length,
            });
        }

        // Candado de aplicación por empresa/período/empleado: evita dos
        // timbrados simultáneos del mismo recibo.
        var candado = $"nomina-timbrar:{_tenant.Db}:periodo:{r.IdPeriodo}:empleado:{r.IdEmpleado}";
        // The lock name combines the session database, period id and employee id, so concurrent
        // requests for the same receipt in one company collide while different receipts proceed.
        // The connection lives until the method ends, after the finally block has released the
        // lock on it.
        await using var cn = Cpq();
        await cn.OpenAsync();
        // A negative result is treated as not obtaining the lock and answered with 409; from here
        // on the lock is held until the finally block.
        if (await NominaRepository.AdquirirCandadoAsync(cn, candado) < 0)
            return StatusCode(409, new { error = "Ya hay un timbrado en curso para este recibo; intenta de nuevo en unos segundos." });

        try
        {
            // Rechecked under the lock and on the lock's connection, so a stamp stored by a
            // request that finished just before is seen before the SACI is called.
            var precheck = await YaTimbradoAsync(r, demo, cn);
            if (precheck is not null) return precheck;

            // RequestAborted cancels the SACI calls if the client disconnects. Connectivity is
            // probed before asking for a session, so an unreachable SACI yields 502 with its
            // detail.
            var ping = await _saci.ProbarConectividadAsync(HttpContext.RequestAborted);
            if (!ping.Ok)
                return StatusCode(502, new { error = "El SACI no responde; no se envió a timbrar.", detalle = ping.Detalle });

            // An empty session key returns errorSesion as a 400; otherwise claveD is handed to
            // TimbrarAsync.
            var (claveD, errorSesion) = await _saci.ObtenerSesionDeEmpresaAsync(_tenant.Db, r.RfcEmisor, HttpContext.RequestAborted);
            if (string.IsNullOrWhiteSpace(claveD))
                return BadRequest(new { error = errorSesion });

            var tr = await _saci.TimbrarAsync(r.Xml, claveD, r.RfcEmisor, demo, HttpContext.RequestAborted);

            // Solo un timbre real queda registrado en la base.
            string? avisoRegistro = null;
            // Demo stamps and failed stamps are never written; a real stamp is stored only when Ok
            // and a non-blank Uuid are both present. cod and Uuid are trimmed, and a null
            // RfcEmisor is stored as an empty string.
            if (!demo && tr.Ok && !string.IsNullOrWhiteSpace(tr.Uuid))
            {
                try
                {
                    await NominaRepository.RegistrarReciboTimbradoAsync(cn, new
                    {
                        per = r.IdPeriodo,
                        emp = r.IdEmpleado,
                        cod = cod.Trim(),
                        uuid = tr.Uuid.Trim(),
                        fecha = tr.FechaTimbrado,
                        rfc = r.RfcEmisor ?? "",
                        total = r.Total,
                        xml = r.Xml,
                        resp = tr.RespuestaCompleta,
                        usr = User?.Identity?.Name,
                    });
                }
                catch (Exception ex)
                {
                    // A storage failure does not turn the response into an error, because the
                    // stamp has already been issued; the UUID is logged and avisoRegistro tells
                    // the user to keep it.
                    _log.LogError(ex, "Recibo de nómina TIMBRADO pero NO guardado (UUID {Uuid}, Periodo {IdPeriodo}, Empleado {IdEmpleado})",
                        tr.Uuid, r.IdPeriodo, r.IdEmpleado);
                    avisoRegistro = "El recibo se timbró pero no se pudo registrar en la base; conserva el UUID y avisa a soporte.";
                }
            }
            // The response mirrors the SACI result, where ok may be false, alongside the receipt
            // totals and builder warnings.
            return Json(new
            {
                ok = tr.Ok, demo = tr.Demo, llamoAlPac = tr.LlamoAlPac, mensaje = tr.Mensaje,
                uuid = tr.Uuid, fechaTimbrado = tr.FechaTimbrado, avisoRegistro,
                totales = new { r.SubTotal, r.Total, r.TotalPercepciones, r.TotalDeducciones, r.TotalOtrosPagos },
                advertencias = r.Advertencias,
            });
        }
        finally
        {
            // Release failures are only logged, so they cannot replace the response already chosen
            // in the try block.
            try { await NominaRepository.LiberarCandadoAsync(cn, candado); }
            catch (Exception ex) { _log.LogWarning(ex, "No se pudo liberar el candado de timbrado {Candado}", candado); }
        }
    }

    /// <summary>
    /// Si el recibo (Periodo/Empleado) ya quedó timbrado, devuelve la respuesta
    /// de rechazo; si no, null y se procede a timbrar. Si la verificación falla
    /// se responde 503.
    /// </summary>
    private async Task<IActionResult?> YaTimbradoAsync(CfdiNominaResultado r, bool demo,
        SqlConnection? cnExistente = null)
    {
        // Any failure while opening, provisioning or querying is logged and becomes 503, so
        // stamping does not proceed when the check cannot be completed.
        try
        {
            // cnExistente: Timbrar comparte la conexión que sostiene el candado;
            // sin ella se abre y dispone una propia.
            var cn = cnExistente ?? Cpq();
            try
            {
                // A shared connection arrives already open, while an own connection is opened
                // here; EnsureAsync runs before the queries in both cases.
                if (cn.State != System.Data.ConnectionState.Open) await cn.OpenAsync();
                await _provisioner.EnsureAsync(cn);
                // A count above zero for this period and employee rejects with 400.
                if (await NominaRepository.ExisteTimbradoAsync(cn, r.IdPeriodo, r.IdEmpleado) > 0)
                    return BadRequest(new { error = "Este recibo de nómina ya está timbrado ante el SAT." });
                if (await NominaRepository.RecibosDelPeriodoAsync(cn, r.IdPeriodo) == 0 && !demo)
                    return BadRequest(new { error = "Este período de nómina no tiene recibos; primero genera los recibos en Coi." });
                return null;
            }
            finally
            {
                // Only a connection created here is disposed; the caller's connection must stay
                // open to hold and later release the lock.
                if (cnExistente is null) await cn.DisposeAsync();
            }
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "No se pudo consultar si el recibo de nómina ya estaba timbrado");
            return StatusCode(503, new { error = "No se pudo verificar si el recibo ya estaba timbrado; consulta el log del servidor." });
        }
    }

    /// <summary>
    /// Opens an XML comment, writes a status line with the counts, lists errors and then warnings,
    /// and ends with "--&gt;" on the last line, so everything after it is the untouched XML.
    /// </summary>
    private static string EncabezadoValidacion(CfdiNominaResultado r)
    {
        var sb = new System.Text.StringBuilder();
        sb.Append("<!--").Append("\n")
          .Append("CFDI 4.0 de Nómina — diagnóstico").Append("\n")
          .Append("estado: ")
          .Append(r.Valido ? "VÁLIDO" : "INVÁLIDO")
          .Append(" · errores: ").Append(r.Errores.Count)
          .Append(" · advertencias: ").Append(r.Advertencias.Count).Append("\n");
        Lista(sb, "ERRORES", r.Errores);
        Lista(sb, "ADVERTENCIAS", r.Advertencias);
        sb.Append("XML original del CFDI 4.0 (no alterado por este diagnóstico) -->").Append("\n");
        return sb.ToString();
    }

    private static void Lista(System.Text.StringBuilder sb, string titulo, List<string> items)
    {
        // An empty list writes no heading at all.
        if (items.Count == 0) return;
        sb.Append("  ").Append(titulo).Append(":\n");
        foreach (var it in items)
            sb.Append("    • ").Append(SeguroEnComentario(it)).Append('\n');
    }

    private static string SeguroEnComentario(string? s)
    {
        var t = (s ?? string.Empty).Replace("\r\n", " ").Replace("\n", " ").Replace("--", "-\u200B-");
        return t.EndsWith("-", StringComparison.Ordinal) ? t + " " : t;
    }
}
