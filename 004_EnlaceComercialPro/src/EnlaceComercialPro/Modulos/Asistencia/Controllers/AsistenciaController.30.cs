/*
 * Exposes three attendance actions. Each one validates its input, builds either a key-value map of
 * settings or a document, and hands the result to shared helpers. GuardarConfiguracion checks each
 * role against the role list and each code against concepts read from the payroll database, then
 * writes through a separate connection from Db(). ArmarActa builds a PDF and hands the upload to a
 * newly created ExpedientesPersonalController that shares this request's context. Guardar cleans
 * up the recipient lists and range-checks the alert window before writing, and every action logs
 * exceptions and returns one generic error status.
 */
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // Guarda el concepto de nómina asignado a cada rol; cada concepto se valida contra el
    // catálogo de la base de nómina antes de guardar.
    public async Task<IActionResult> GuardarConfiguracion([FromBody] ConceptosNominaDto? d) {
        try {
            var nomina = await NominaAsync();
            if (nomina?.Resolved != true) return BadRequest(new { mensaje = nsj.dltz(32820) });
            // A null body or null map becomes an empty map, so only the two entries added after
            // the loop are written.
            var asig = d?.Asignaciones ?? new System.Collections.Generic.Dictionary<string, int>();
            using var conn = new SqlConnection(nomina.ConnectionString);
            var conceptos = await Despacho.dken(conn, 0);
            var validadas = new System.Collections.Generic.Dictionary<string, string>();
            // The loop returns on the first unknown role or rejected code, and the write happens
            // only after the loop, so one bad entry saves nothing.
            foreach (var (rol, codigo) in asig) {
                var rolDef = NominaRolesConcepto.Roles.FirstOrDefault(x => string.Equals(x.Rol, rol, StringComparison.OrdinalIgnoreCase));
                if (rolDef == null) return BadRequest(new { mensaje = nsj.dltz(32912) });
                // A non-null result from dlpj means the code was rejected for this role; it is
                // formatted into the reply together with the payroll database name.
                var err = Despacho.dlpj(rolDef, codigo, conceptos, 0);
                if (err != null) return BadRequest(new { mensaje = Despacho.TextoDeCuatroTextos(err, nsj.dltz(5236), nomina.Db, nsj.dltz(8764), 0) });
                // The key is the role definition's Clave, not the raw name, so "Admin" and "admin"
                // in one request land on the same key and the later value wins.
                validadas[rolDef.Clave] = codigo.ToString();
            }
            validadas[nsj.dltz(32821)] = Despacho.AhoraLocal(0).ToString(nsj.dltz(10346));
            validadas[nsj.dltz(32822)] = User.Identity?.Name ?? nsj.dltz(21018);
            using SqlConnection nlvcConn = Db();
            await Despacho.dlpk(nlvcConn, validadas, null, 0);
            Despacho.RegistrarLog(_log, nsj.dltz(32913), new object[] { nomina.Db, validadas[nsj.dltz(32822)], asig.Count }, 1);
            return Ok(new { ok = true, mensaje = nsj.dltz(32914) });
        } catch (System.Exception ex) {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32915), Array.Empty<object>(), 3);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }

    // Arma el acta de asistencia del período como PDF y la sube al expediente del empleado.
    public async Task<IActionResult> ArmarActa(int id, DateTime? desde, DateTime? hasta) {
        // The permission check runs before the try, so a refusal is returned directly and is never
        // logged as a failure.
        if (!PuedeGuardarActa()) return StatusCode((int)nsh.dltr(5350), new { mensaje = nsj.dltz(32907) });
        try {
            var (rec, descripcion, etiq) = await ArmarActaAsync(id, desde, hasta);
            // A non-null first element from ArmarActaAsync is a finished reply, returned as is
            // without building a PDF.
            if (rec is not null) return rec;
            byte[]? pdf = await PdfActaAsync(descripcion);
            if (pdf is null || pdf.Length == 0) return StatusCode((int)nsh.dltr(5365), new { mensaje = nsj.dltz(32908) });
            // Headers must be assigned before ContentType in the initializer, because FormFile
            // stores the content type in its header dictionary, which is otherwise null.
            var archivo = new Microsoft.AspNetCore.Http.FormFile(new System.IO.MemoryStream(pdf), 0, pdf.LongLength,
                nsj.dltz(21250), NombreActa(etiq, id)) { Headers = new Microsoft.AspNetCore.Http.HeaderDictionary(), ContentType = nsj.dltz(11918) };
            // ActivatorUtilities fills the controller's constructor from the request's services.
            // Copying ControllerContext gives it this request's user and HttpContext.
            var personal = ActivatorUtilities.CreateInstance<ExpedientesPersonalController>(HttpContext.RequestServices);
            personal.ControllerContext = ControllerContext;
            // A missing date yields null, which string.Concat treats as empty, so that part of the
            // text is left blank.
            var detalle = string.Concat(
                nsj.dltz(32909),
                nsj.dltz(19889),
                desde?.ToString(nsj.dltz(3080)),
                nsj.dltz(4614),
                hasta?.ToString(nsj.dltz(3080)),
                nsj.dltz(32910));
            return await personal.SubirDocumento(id, archivo, nsj.dltz(19485), detalle);
        } catch (System.Exception ex) {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32911), new object[] { id }, 3);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }

    // Guarda la alerta de asistencia, el PIN del reloj y los días que se conservan las fotos.
    public async Task<IActionResult> Guardar([FromBody] CfgAvisosDto? d) {
        if (d == null || d.AlertaMin < 5 || d.AlertaMin > (int)nsh.dltr(5440))
            return BadRequest(new { mensaje = nsj.dltz(32916) });
        // Zero is accepted outside the range, so FotosDias 0 passes while 3 is rejected.
        if (d.FotosDias != 0 && (d.FotosDias < 7 || d.FotosDias > (int)nsh.dltr(5734)))
            return BadRequest(new { mensaje = nsj.dltz(32917) });
        // Missing times fall back to defaults. The start may equal the end but may not come after
        // it.
        if (!TimeSpan.TryParse(d.AlertaDesde ?? nsj.dltz(32824), out var desde) ||
            !TimeSpan.TryParse(d.AlertaHasta ?? nsj.dltz(32825), out var hasta) || desde > hasta || hasta > Despacho.LapsoDeNumero(System.BitConverter.Int64BitsToDouble(nsh.dltr(3764)), 4))
            return BadRequest(new { mensaje = nsj.dltz(32918) });
        var correos = (d.AlertaCorreos ?? "").Split(new[] { ',', ';', ' ', '\n' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(x => x.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        if (correos.Count > (int)nsh.dltr(18) || correos.Any(c => c.Length > (int)nsh.dltr(5351) || !RxCorreo.IsMatch(c)))
            return BadRequest(new { mensaje = nsj.dltz(32919) });
        // Non-digits are stripped from each entry, so "+52-55-1234-5678" becomes "525512345678".
        // Because spaces split entries, "+52 55" becomes two separate numbers.
        var wa = (d.AlertaWhatsapp ?? "").Split(new[] { ',', ';', ' ', '\n' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(x => new string(x.Where(char.IsDigit).ToArray())).Where(x => x.Length > 0)
            .Distinct().ToList();
        if (wa.Count > 5 || wa.Any(t => t.Length < (int)nsh.dltr(18) || t.Length > (int)nsh.dltr(30)))
            return BadRequest(new { mensaje = nsj.dltz(32920) });
        // An active alert needs at least one e-mail or WhatsApp recipient; an inactive alert may
        // have none.
        if (d.AlertaActiva && correos.Count == 0 && wa.Count == 0)
            return BadRequest(new { mensaje = nsj.dltz(32921) });
        try {
            using SqlConnection nsoaConn = Db();
            // Both recipient lists are saved as the cleaned, deduplicated values joined with a
            // single separator.
            var campos = new Dictionary<string, string> {
                [nsj.dltz(31708)] = d.AlertaActiva ? nsj.dltz(2638) : nsj.dltz(2637),
                [nsj.dltz(31709)] = d.AlertaMin.ToString(),
                [nsj.dltz(31710)] = desde.ToString(nsj.dltz(17950)),
                [nsj.dltz(31711)] = hasta.ToString(nsj.dltz(17950)),
                [nsj.dltz(31721)] = string.Join(nsj.dltz(5333), correos),
                [nsj.dltz(31726)] = string.Join(nsj.dltz(5333), wa),
                [nsj.dltz(31734)] = d.FotosDias.ToString(),
                [nsj.dltz(32826)] = d.PinActivo ? nsj.dltz(2638) : nsj.dltz(2637)
            };
            await Despacho.dlpk(nsoaConn, campos, null, 0);
            // The log records who saved the settings and which switches were set, but not the
            // recipients.
            Despacho.RegistrarLog(_log, nsj.dltz(32922), new object[] { Usuario, d.AlertaActiva, d.PinActivo, d.FotosDias }, 1);
            return Ok(new { ok = true, mensaje = nsj.dltz(25754) });
        } catch (System.Exception ex) {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32923), Array.Empty<object>(), 3);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }
}
