/*
 * Serves three administrative POST endpoints: recording an employee record's rest-day pattern,
 * saving clock-in devices, and replacing a work centre's supervisors. Each endpoint validates the
 * request body first, then opens the database connection and checks that the target exists before
 * writing. Any unexpected exception is logged and returned as a generic 500. For devices, a plain
 * token exists only in memory and in the returned links and QR images, while the value passed for
 * storage is HashToken's output.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Mvc;
using QRCoder;
using static EnlaceSuite.Shared.Permisos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // ---------------- Descansos/vacaciones -----------------

        [HttpPost("descansos")]
        public async Task<IActionResult> CapturarDescanso([FromBody] DescansoDto? d, int expedienteId)
        {
            try
            {
                // A null body or missing fields become empty strings. An unknown mode then matches
                // no branch, so patron and inicioDia are passed on as null.
                var modo = (d?.Modo ?? "").Trim().ToUpperInvariant();
                var tipo = (d?.Patron ?? "").Trim().ToUpperInvariant();
                string? patron = null; DateTime? inicioDia = null;
                if (modo == DescansoPatron)
                {
                    // Requires exactly seven characters, each 0 or 1, read Monday to Sunday per
                    // the message. For example, "0000011" passes, while "000001" and "00000a1" are
                    // rejected.
                    if (tipo.Length != 7 || !tipo.All(c => c is '0' or '1')) return BadRequest(new { error = "Patrón inválido (7 dígitos 0/1, lun→dom)." });
                    patron = tipo;
                    // This mode takes no start date from the caller; its cycle is anchored to
                    // LunesBase.
                    inicioDia = LunesBase;
                }
                else if (modo == DescansoSemanal)
                {
                    if (tipo.Length != 7 || !tipo.All(c => c is '0' or '1')) return BadRequest(new { error = "Patrón inválido (7 dígitos 0/1, lun→dom)." });
                    // The start must fall in year 2000 or later and before one year from today.
                    // Its time of day is dropped.
                    if (!d!.Inicio.HasValue || d.Inicio.Value.Year < 2000 || d.Inicio.Value >= DateTime.Today.AddYears(1)) return BadRequest(new { error = "Fecha de inicio inválida." });
                    patron = tipo;
                    inicioDia = d.Inicio.Value.Date;
                }
                else if (modo == DescansoMultiple)
                {
                    // Loose-days mode is always refused and points users to the weekly mode.
                    return BadRequest(new { error = "Los días sueltos ahora se registran como descanso semanal." });
                }
                using var cn = Db();
                await cn.OpenAsync();
                // The order is table presence, then scope (Forbid), then employee lookup, so an
                // out-of-scope record is never looked up.
                if (!await TablaExisteAsync(cn)) return SinTabla();
                if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();
                var (exp, empleadoId) = await ExpedienteEmpleadoAsync(cn, expedienteId);
                if (exp == 0) return NotFound(new { error = "No se encontró tu número de empleado en la nómina." });
                // When the caller gives no Desde, the rest days start on the date returned by
                // FechaLtAsync, with the time dropped.
                var ltCap = (await FechaLtAsync(cn, empleadoId)).Date;
                var de = (d!.Desde ?? ltCap).Date;
                // The allowed start runs from two days before LT up to, but not including, one
                // year after. For example, an LT of 2024-03-10 allows 2024-03-08 through
                // 2025-03-09.
                if (de < ltCap.AddDays(-2) || de >= ltCap.AddYears(1)) return BadRequest(new { error = "El descanso debe iniciar hasta 2 días antes de la LT y no más de un año después." });
                // Closed months are checked only when the start is before LT, over the range from
                // de to LT.
                if (de < ltCap && await CerradoEnRangoAsync(cn, de, ltCap, empleadoId)) return BadRequest(new { error = "Uno de los días está en un mes cerrado." });

                int id;
                // When the requests table exists, the capture runs in a transaction that commits
                // only if DescansoCapturarAsync returns. Otherwise the direct write is used, and
                // it does not receive de.
                if (await TablaExisteAsync(cn, "rh_vacaciones_solicitudes"))
                {
                    using var tx = cn.BeginTransaction();
                    id = await DescansoCapturarAsync(cn, tx, expedienteId, patron, inicioDia, de, Usuario);
                    tx.Commit();
                }
                else
                {
                    id = await DescansoDirectoAsync(cn, expedienteId, patron, inicioDia, Usuario);
                }
                // A zero id from either path is reported the same way as a missing employee.
                if (id == 0) return NotFound(new { error = "No se encontró tu número de empleado en la nómina." });
                _log.LogInformation("Descanso capturado exp {Exp}: {Modo}/{Patron}/{InicioDia}/{Desde} por {Quien}.", expedienteId, modo, patron, inicioDia, de, Usuario);
                // A start after LT gets the generic message. A start on or before LT, including
                // the default, shows the date.
                return Ok(new { ok = true, mensaje = de > ltCap ? "Descanso registrado." : $"Descanso registrado desde el {de:yyyy-MM-dd}." });
            }
            catch (Exception ex) { _log.LogError(ex, "Error al capturar descanso del expediente {Expediente}.", expedienteId); return StatusCode(500, new { error = "Error interno del servidor." }); }
        }

        // ---------------- Administración del checador (requiere permiso) -----------------

        // Alta (Id=0) o edición (Id>0). En el alta, o si se pide NuevoToken, genera un token nuevo
        // y devuelve su enlace y su código QR; solo se guarda el token protegido.
        [HttpPost("dispositivos")]
        [RequiresPermission(NOMINA, RC_DISP, AsistenciaDispositivos)]
        public async Task<IActionResult> GuardarDispositivo([FromBody] DispositivoDto? d)
        {
            try
            {
                // A null from Limpio rejects the request, as does a null body.
                var nombre = Limpio(d?.Nombre, 12);
                if (d == null || nombre == null) return BadRequest(new { error = "Nombre (12 chars máx.) requerido." });
                var empresa = _personal.Empresa;
                if (EsMatriz(empresa)) return BadRequest(new { error = "Estás en MATRIZ: entra a la empresa botín para acceder al checador." });
                using var cn = Db();
                // A CentroId of zero or less is treated as no centre: it skips this check and is
                // stored as null.
                if (d.CentroId is > 0 && await CentroValidoAsync(cn, d.CentroId.Value) is not null) return BadRequest(new { error = "Centro de trabajo inválido." });
                string? token = null;
                int id;
                // When editing, a token is created only if NuevoToken is set. Otherwise a null
                // hash is passed and no links are returned.
                if (d.Id is > 0)
                {
                    if (d.NuevoToken) token = Nuevo(40);
                    var n = await ActualizarDispositivoAsync(cn, d.Id.Value, nombre, d.CentroId is > 0 ? d.CentroId : null, d.Activo, token == null ? null : HashToken(token));
                    // A zero from the update means no matching device, so the request gets a 404.
                    if (n == 0) return NotFound(new { error = "Dispositivo no encontrado." });
                    id = d.Id.Value;
                }
                else
                {
                    token = Nuevo(40);
                    id = await InsertarDispositivoAsync(cn, nombre, d.CentroId is > 0 ? d.CentroId : null, HashToken(token), Usuario);
                }
                string? enlace = null, qr = null, enlaceApp = null, qrApp = null, intentApp = null;
                // Links and QR images are built only when a new token was generated, so plain
                // edits return them as null.
                if (token != null)
                {
                    // The key joins the company and the token with a dot and is URL-escaped inside
                    // the query string.
                    var clave = empresa + "." + token;
                    enlace = $"{Request.Scheme}://{Request.Host}/api/rrhh/asistencia/marcar-qr?api-key={Uri.EscapeDataString(clave)}";
                    using var generador = new QRCodeGenerator();
                    using var datos = generador.CreateQrCode(enlace, QRCodeGenerator.ECCLevel.M);
                    // The QR uses error-correction level M at 6 pixels per module, encoded as a
                    // PNG data URI.
                    qr = "data:image/png;base64," + Convert.ToBase64String(new PngByteQRCode(datos).GetGraphic(6, true));
                    (enlaceApp, qrApp, intentApp) = VinculoApp(clave);
                }
                return Ok(new { ok = true, id, enlace, qr, enlaceApp, qrApp, intentApp, mensaje = token != null ? "Dispositivo guardado. Escanea el nuevo QR." : "Dispositivo guardado." });
            }
            catch (Exception ex) { _log.LogError(ex, "Error al guardar dispositivo."); return StatusCode(500, new { error = "Error interno del servidor." }); }
        }

        // ---------------- Administración de encargados -----------------

        [HttpPost("encargados")]
        [RequiresPermission(NOMINA, PG_REG, RC_DISP)]
        public async Task<IActionResult> Encargados([FromBody] EncargadosDto? d)
        {
            try
            {
                if (d == null || d.CentroId <= 0) return BadRequest(new { error = "Centro inválido." });
                // Blank entries and entries longer than 12 characters are dropped. Duplicates are
                // removed ignoring case, and at most 50 are kept.
                var usuarios = (d.Usuarios ?? new List<string>()).Select(x => (x ?? "").Trim()).Where(x => x.Length > 0 && x.Length <= 12);
                var lista = usuarios.Distinct(StringComparer.OrdinalIgnoreCase).Take(50).ToList();
                using var cn = Db();
                await cn.OpenAsync();
                if (await CentroValidoAsync(cn, d.CentroId) is not null) return NotFound(new { error = "No se encontró el centro de trabajo." });
                // An empty list skips validation and saves no supervisors, which the reply
                // describes as approval by HR.
                if (lista.Count > 0)
                {
                    using var cnI = DbIdentidad();
                    var encontrados = await TX.EmpListAsync(cnI, lista, _personal.Empresa ?? "");
                    // If the count of employees found differs from the list length, the whole save
                    // is rejected.
                    if (encontrados != lista.Count) return BadRequest(new { error = "Uno o más empleados ya no están disponibles." });
                }
                await GuardarEncargadosAsync(cn, d.CentroId, lista, Usuario);
                return Ok(new { ok = true, mensaje = lista.Count == 0 ? "Sin encargados (aprueba RRHH)." : "Encargados guardados." });
            }
            catch (Exception ex) { _log.LogError(ex, "Error al guardar encargados."); return StatusCode(500, new { error = "Error interno del servidor." }); }
        }
    }
}
