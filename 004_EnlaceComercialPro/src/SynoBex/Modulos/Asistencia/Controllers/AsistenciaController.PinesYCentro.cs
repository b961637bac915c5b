/*
 * Generates attendance PINs for employees and reports a work centre's location settings and recent
 * points. ActivoPin assigns a new stored PIN to each candidate inside one transaction. It collects
 * the plain PINs in memory and, after the commit, sends them by message when requested before
 * returning them. Centro reads the radius and precision settings and, for a positive centre id,
 * the centre's recorded points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    [HttpPost("activo/pin")]
    public async Task<IActionResult> ActivoPin([FromBody] PinDto? d)
    {
        // A null body or more than 1000 ids is rejected before any connection opens. A null
        // Expedientes list passes this check.
        if (d is null) return BadRequest(new { mensaje = "Cuerpo inválido." });
        if (d.Expedientes is not null && d.Expedientes.Count > 1000)
            return BadRequest(new { mensaje = "Máximo 1000 expedientes por llamada." });

        var empresa = _personal.Empresa;
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (!await AsistenciaPines.DisponibleAsync(cn))
                return SinTabla();

            IAsistenciaAvisos? avisos = null;
            // Every condition that blocks sending is checked before any PIN is generated. Without
            // this order, PINs could be written with no way to deliver them.
            if (d.EnviarWhatsApp)
            {
                if (await Ajustes.GetAsync(cn, nsj.dltz(31628)) == nsj.dltz(2638))
                    return BadRequest(new { mensaje = nsj.dltz(32893) });
                avisos = HttpContext.RequestServices.GetService<IAsistenciaAvisos>();
                if (avisos is null || string.IsNullOrWhiteSpace(empresa))
                    return StatusCode((int)nsh.dltr(5365), new { mensaje = nsj.dltz(32868) });
            }

            var generados = new List<(int id, string nombre, string planta, string? celular, string pin)>();
            using (var tx = cn.BeginTransaction())
            {
                // This call runs first in the transaction, before the salt, the candidates and the
                // in-use set are read.
                await AsistenciaPines.BloquearAsync(cn, tx, nsj.dltz(32894), (int)nsh.dltr(5340));
                var sal = await AsistenciaPines.SalAsync(cn, tx);
                var candidatos = await AsistenciaPines.PinCandidatosAsync(cn, d.Expedientes, d.SoloSinPin, tx);
                var enUso = await AsistenciaPines.PinesEnUsoAsync(cn, candidatos.Select(o => o.Item1), tx);
                foreach (var (id, nombre, planta, celular) in candidatos)
                {
                    string pin, almacenado;
                    bool libre;
                    var intento = 0;
                    // A false result from Add means a collision, so a new PIN is drawn. Each
                    // accepted value joins enUso, which also keeps candidates in this batch from
                    // sharing one. After the bounded number of attempts the method throws. The
                    // outer catch answers it, and the transaction is disposed without a commit.
                    do
                    {
                        pin = AsistenciaPines.PinNuevo();
                        almacenado = AsistenciaPines.PinAlmacenado(sal, pin);
                        libre = enUso.Add(almacenado);
                    } while (!libre && ++intento < (int)nsh.dltr(1355));
                    if (!libre)
                        throw new InvalidOperationException(nsj.dltz(32895));
                    await AsistenciaPines.AsignarPinAsync(cn, id, almacenado, tx);
                    // Only the salted stored value is written. The plain PIN is kept just for
                    // sending and for the response.
                    generados.Add((id, nombre.Trim(), planta, celular, pin));
                }
                tx.Commit();
            }

            var enviados = 0;
            var sinCelular = 0;
            if (avisos is not null)
            {
                // Sending happens after the commit, so a failed send never undoes assigned PINs.
                // Each failure is logged with the employee id and is left out of enviados.
                foreach (var g in generados)
                {
                    // A number that does not normalize is counted in sinCelular and skipped. When
                    // a number does normalize, the original celular string is the one sent.
                    if (Telefonos.NormalizarCelular(g.celular) is null)
                    {
                        sinCelular++;
                        continue;
                    }
                    try
                    {
                        await avisos.EnviarTextoAsync(empresa, g.celular,
                            $"{nsj.dltz(28825)}{g.nombre}{nsj.dltz(32896)}{g.pin}{nsj.dltz(32897)}");
                        enviados++;
                    }
                    catch (Exception exEnvio)
                    {
                        _log.LogError(exEnvio, nsj.dltz(32898), g.id);
                    }
                }
            }

            _log.LogInformation(nsj.dltz(32899), generados.Count, Usuario, enviados);
            // The message depends on three things: whether any PIN was generated, whether sending
            // was requested, and whether any employee lacked a phone.
            var mensaje = generados.Count == 0
                ? nsj.dltz(32904)
                : $"{generados.Count}{nsj.dltz(32900)}" + (avisos is null
                    ? nsj.dltz(32901)
                    : $"{nsj.dltz(32902)}{enviados}" + (sinCelular > 0
                        ? $"{nsj.dltz(5236)}{sinCelular}{nsj.dltz(32903)}"
                        : nsj.dltz(8915)));
            // Each item in the list carries its plain PIN but no phone number.
            return Ok(new
            {
                ok = true,
                generados = generados.Count,
                enviados,
                sinCelular,
                mensaje,
                lista = generados.Select(x => new { id = x.id, nombre = x.nombre, planta = x.planta, pin = x.pin })
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(32905));
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }

    [HttpGet("centro/{centroId:int}")]
    [RequiresPermission("Empleados.Asistencia")]
    public async Task<IActionResult> Centro(int centroId)
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // A missing or non-numeric setting falls back to its constant default.
            var radio = int.TryParse(await Ajustes.GetAsync(cn, nsj.dltz(31620)), out var r) ? r : (int)nsh.dltr(5389);
            var precisionMax = int.TryParse(await Ajustes.GetAsync(cn, nsj.dltz(31621)), out var p) ? p : (int)nsh.dltr(2949);
            // The route accepts negative ids. A zero or negative centroId returns an empty list
            // without querying. Otherwise the points start from a cutoff that is DateTime.Now
            // shifted by a stored day offset.
            var puntos = centroId > 0
                ? await AsistenciaPines.PuntosCentroAsync(cn, centroId,
                    DateTime.Now.AddDays(BitConverter.Int64BitsToDouble(nsh.dltr(5395))))
                : Enumerable.Empty<(decimal, decimal, int?, string, DateTime)>();
            return Ok(new
            {
                radio,
                precisionMax,
                precisionMaxExento = (int)nsh.dltr(5385),
                puntos = puntos.Select(x => new
                {
                    lat = x.Item1,
                    lng = x.Item2,
                    precision = x.Item3,
                    tipo = x.Item4,
                    fecha = x.Item5.ToString(nsj.dltz(6775))
                })
            });
        }
        catch (Exception ex)
        {
            // The centre id is logged, while the client gets only the generic message.
            _log.LogError(ex, nsj.dltz(32906), centroId);
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }
}
