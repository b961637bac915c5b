/*
 * Records or edits a worker's affiliation movement sent by POST, and separately writes a generated
 * submission text to disk. Guardar builds the movement on the server from the request and the
 * employer numbers returned by DispmagFormato.SiguienteNumerosAsync. It then applies three layers
 * of checks in order: hard validation errors (400), duplicates (409), and soft warnings that the
 * client must confirm by resending with Confirmado set. After that it updates the row when Id is
 * given, or inserts a new one, and logs the action. GuardarDispmag uses the caller's connection to
 * save text named after the lote and record its path through ActDispmag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController : ControllerBase
{
[HttpPost] public async Task<IActionResult> Guardar([FromBody] MovimientoDto? d)
{
        if (d == null)
        {
            return BadRequest(new
            {
                mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B01")
            });
        }
        // A null type becomes an empty string, which fails the Tipos lookup below and is rejected
        // with 400.
        var tipo = (d.TipoMovimiento ?? "").Trim();
        if (!Personal.Servicios.DispmagFormato.Tipos.ContainsKey(tipo))
        {
            return BadRequest(new
            {
                mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B12")
            });
        }
        // Users without admin rights may only submit type "00"; every other type gets 403 before
        // any database work.
        if (!PuedeAdministrar() && tipo != "00")
        {
            return StatusCode(StatusCodes.Status403Forbidden, new
            {
                mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B13")
            });
        }
        try
        {
            using var db = Db();
            if (!await TablaAsync(db))
            {
                return BadRequest(new
                {
                    mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B14")
                });
            }

            // The client never supplies RP or guía. If either counter value is blank, the request
            // stops with faltaConfig so the client can tell a configuration gap from bad input.
            // The umf value is used only when the request has none.
            var (rp, guia, umf) = await DispmagFormato.SiguienteNumerosAsync(db);
            if (string.IsNullOrWhiteSpace(rp) || string.IsNullOrWhiteSpace(guia))
            {
                return BadRequest(new
                {
                    mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B15"),
                    faltaConfig = true
                });
            }

            // El movimiento se arma del lado del servidor: el cliente no puede dictar el RP/guía.
            var m = new MovimientoImss
            {
                RegistroPatronal = rp,
                Guia = guia,
                TipoMovimiento = tipo,
                Nss = new string((d.Nss ?? "").Where(char.IsDigit).ToArray()),
                ApellidoPaterno = (d.ApellidoPaterno ?? "").Trim(),
                ApellidoMaterno = (d.ApellidoMaterno ?? "").Trim(),
                Nombre = (d.Nombre ?? "").Trim(),
                Curp = (d.Curp ?? "").Trim().ToUpperInvariant(),
                Sbc = Math.Round(d.Sbc ?? 0m, 2),
                TipoTrabajador = d.TipoTrabajador ?? 1,
                TipoSalario = d.TipoSalario ?? 0,
                Jornada = d.Jornada ?? 0,
                Fecha = (d.FechaMovimiento ?? DateTime.MinValue).Date,
                Umf = string.IsNullOrWhiteSpace(d.Umf) ? umf : d.Umf.Trim(),
                ClaveTrabajador = (d.ClaveTrabajador ?? "").Trim(),
                CausaBaja = tipo == "08" ? (d.CausaBaja ?? "").Trim().ToUpperInvariant() : ""
            };
            // Validar's list is extended here, so format errors and date errors come back together
            // in one 400 response.
            var errores = DispmagFormato.Validar(m);
            // A missing date arrives as DateTime.MinValue and is rejected. Future dates are
            // allowed up to 31 days ahead: today plus 31 passes, today plus 32 fails.
            if (m.Fecha == DateTime.MinValue)
            {
                errores.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B16"));
            }
            else if (m.Fecha > DateTime.Today.AddDays(31))
            {
                errores.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B17"));
            }
            // Validaciones de datos del trabajador (texto libre): RFC y CP.
            // Opcionales; si llegan y son basura, rechaza el alta.
            var rfc = (d.Rfc ?? "").Trim().ToUpperInvariant();
            var cp = (d.CodigoPostal ?? "").Trim();
            var ocupAlta = (d.Ocupacion ?? "").Trim();
            // RFC needs 3–4 letters (A–Z, Ñ, &), six digits and three alphanumerics, so
            // "abcd850101xy1" passes after upper-casing. An empty RFC or CP skips its check.
            if (rfc.Length > 0 && !System.Text.RegularExpressions.Regex.IsMatch(rfc,
                @"^[A-ZÑ&]{3,4}\d{6}[A-Z0-9]{3}$")) errores.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B18"));
            if (cp.Length > 0 && !System.Text.RegularExpressions.Regex.IsMatch(cp, @"^\d{5}$")) errores.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B19"));
            // Occupation is never an error; anything over 8 characters is silently cut, so
            // "OPERADORES" is stored as "OPERADOR".
            if (ocupAlta.Length > 8) ocupAlta = ocupAlta.Substring(0, 8);
            if (errores.Count > 0)
            {
                return BadRequest(new
                {
                    mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B20"),
                    errores = errores
                });
            }

            var avisos = new List<string>();
            // The first duplicate check passes d.Id so that BuscarMovimientoDuplicadoAsync can
            // tell the record being edited apart from others.
            var dup = await SubirDispmag.BuscarMovimientoDuplicadoAsync(db, m.Nss, m.TipoMovimiento, m.Fecha, d.Id);
            if (dup.HasValue)
            {
                return Conflict(new
                {
                    mensaje = "Ya existe el movimiento " + dup.Value + " con el mismo NSS, tipo y fecha."
                });
            }

            // The second check compares NSS, type and date against listarMovsImssAsync and reports
            // the lote of the match. The same list also supplies the worker's latest movement
            // below.
            var movs = await listarMovsImssAsync(db);
            {
                var repetido = movs.FirstOrDefault(c => c.Nss == m.Nss && c.Tipo == tipo && c.Fecha == m.Fecha);
                if (repetido != null)
                {
                    return Conflict(new
                    {
                        mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B24") + repetido.Lote + Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B25")
                    });
                }
            }
            // Latest movement for this NSS by date. With a descending order, null dates sort last,
            // so a dated movement is preferred.
            var ultimo = movs.Where(c => c.Nss == m.Nss).OrderByDescending(c => c.Fecha).FirstOrDefault();
            // Warnings are soft. Each adds a line to avisos, and none blocks the save once the
            // client confirms.
            if (ultimo != null && tipo == "00" && ultimo.Tipo != "08")
            {
                avisos.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B26") + (DispmagFormato.Tipos.GetValueOrDefault(ultimo.Tipo, ultimo.Tipo)) + " del " + ultimo.Fecha?.ToString("dd/MM/yyyy") + Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B27"));
            }
            if (tipo == "17" || tipo == "08")
            {
                if (ultimo != null && ultimo.Tipo == "08")
                    avisos.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B28") + ultimo.Fecha?.ToString("dd/MM/yyyy") + Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B29"));
            }
            // The date Ymd derives from the movement date triggers a warning when it is already
            // past, and is returned as venceEl after an insert.
            var fmov = Ymd(m.Fecha);
            if (DateTime.Today > fmov)
                avisos.Add(Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B30") + fmov.ToString("dd/MM/yyyy") + Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B31"));
            // Type "08" is exempt from the zero-salary warning. Sbc was rounded to two decimals
            // with Math.Round's default to-even rule, so 0.004 becomes 0.00 and warns.
            if (tipo != "08" && m.Sbc < 0.01m)
                avisos.Add("Revisa el 'Salario': viene en cero y el IMSS no acepta el archivo así.");
            // A 200 with success=false means nothing was saved. The same payload must come back
            // with Confirmado=true to pass this point.
            if (avisos.Count > 0 && !d.Confirmado)
            {
                return Ok(new
                {
                    success = false,
                    requiereConfirmacion = true,
                    avisos = avisos
                });
            }

            if (d.Id.HasValue)
            {
                var guardado = d.Id.Value;
                // Editing requires admin rights even for type "00". This check runs only after all
                // validation and warnings have passed.
                if (!PuedeAdministrar())
                {
                    return StatusCode(StatusCodes.Status403Forbidden, new
                    {
                        mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B21")
                    });
                }

                // Same fields as an insert, plus the Id to update. Notes go through Recorta with a
                // limit of 120.
                var ok = await GuardarMovAsync(db, new
                {
                    m.TipoMovimiento, m.RegistroPatronal, m.Nss, m.ApellidoPaterno, m.ApellidoMaterno,
                    m.Nombre, m.Curp, m.Sbc, m.TipoTrabajador, m.TipoSalario, m.Jornada, m.Fecha, m.Umf, m.Guia,
                    m.ClaveTrabajador, m.CausaBaja, Notas = Recorta(d.Notas, 120), Id = guardado, Rfc = rfc, Cp = cp, Ocup = ocupAlta
                });
                // Zero from GuardarMovAsync means no row was saved for that Id, and the caller
                // gets 409.
                if (ok == 0)
                {
                    return Conflict(new
                    {
                        mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B22")
                    });
                }
                // A logging failure is swallowed so an update that is already saved still returns
                // success.
                try
                {
                    await LogAccionAsync(db, Usuario, Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B23"),
                        "Movimiento IMSS " + guardado + ": " + tipo, Ip);
                }
                catch
                {
                }

                return Ok(new
                {
                    success = true,
                    id = guardado
                });
            }

            // The new id returned here appears both in the log text and in the response.
            var id = await AlMovAsync(db, new
            {
                m.TipoMovimiento, m.RegistroPatronal, m.Nss, m.ApellidoPaterno, m.ApellidoMaterno,
                m.Nombre, m.Curp, m.Sbc, m.TipoTrabajador, m.TipoSalario, m.Jornada, m.Fecha, m.Umf, m.Guia,
                m.ClaveTrabajador, m.CausaBaja, Notas = Recorta(d.Notas, 120), Usuario = Usuario, Rfc = rfc, Cp = cp, Ocup = ocupAlta
            });
            // As with the update, a logging failure does not turn a completed insert into an
            // error.
            try
            {
                await LogAccionAsync(db, Usuario, Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B32"),
                    "Movimiento IMSS " + id + ": " + tipo, Ip);
            }
            catch
            {
            }

            return Ok(new
            {
                success = true,
                id = id,
                venceEl = fmov.ToString("yyyy-MM-dd")
            });
        }
        catch (Exception ex)
        {
            // Any unexpected exception, including database errors, is logged with details, while
            // the client gets only a generic 500 message.
            _log.LogError(ex, Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B33"));
            return StatusCode(StatusCodes.Status500InternalServerError, new
            {
                mensaje = Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B34")
            });
        }
    }

private async Task GuardarDispmag(SqlConnection db, string html, long lote, int dispmagId)
{
        // When TablaAsync reports false, nothing is written and the caller gets no indication.
        if (!await TablaAsync(db))
        {
            return;
        }
        var raiz = RaizDispmag();
        // CreateDirectory does nothing if the folder already exists, so repeated calls are
        // harmless.
        System.IO.Directory.CreateDirectory(raiz);
        var ruta = System.IO.Path.Combine(raiz, $"{lote}.txt");
        // The file is named after the lote, so writing the same lote again overwrites it.
        // UTF8Encoding(true) writes a byte-order mark at the start.
        await System.IO.File.WriteAllTextAsync(ruta, html, new System.Text.UTF8Encoding(true));
        // The path is stored only after the write succeeds, so a failed write never leaves a path
        // recorded for a missing file.
        await ActDispmag(db, dispmagId, ruta);
    }
}
