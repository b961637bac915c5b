/*
 * Serves two read-only attendance endpoints. Each opens its own SQL connection and checks
 * TablaAsync before querying, returning SinTabla if the check fails. The summary endpoint runs its
 * lookups one at a time on that single connection. It then builds its counts and its per-centre
 * list in memory from the PicadasHoyAsync rows. Both endpoints log any exception and answer 500
 * with a generic message.
 */
using System.Collections.Concurrent;
using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Dapper;
using SynoBex.Services;
using EnlaceComercialPro.Filters;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using SecurityClaims = System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    [HttpGet("resumen")]
    public async Task<IActionResult> ObtenerResumenAsync()
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            // The check runs before any lookup, so a missing table gives the SinTabla response and
            // no query runs.
            if (!await TablaAsync(cn)) return SinTabla();

            var puertas  = await ObtenerPuertasAsync(cn);
            var (zonaSugerida, zonaMotivo) = await ZonaSugeridaAsync(cn);
            var activos = await PicadasHoyAsync(cn);
            // An Item1 of 0 means no match, and matriz is then sent as null.
            var matriz = await CentroPorNombreAsync(cn, NombreCentro, null);
            // Only the first Item1 per Item2 is kept, so a repeated key never makes ToDictionary
            // throw. Only the keys are read later, for conTurno.
            var primeros = (await EmpleadosPorTurnoAsync(cn, NombreTurno))
                .GroupBy(x => x.Item2)
                .ToDictionary(g => g.Key, g => g.First().Item1);
            // The counts overlap: a row lacking both Item2 and Item4 counts in all three. For
            // example, the rows (centre, no shift), (no centre, shift) and (none, none) give
            // sinTurno 2, sinCentro 2 and sinCentroSinTurno 1. The centros list keeps only rows
            // with a centre and no shift, grouped by centre id and name and sorted by name.
            return Ok(new
            {
                zonaSugerida, zonaMotivo,
                estandar = puertas.ToDictionary(kv => kv.Key, kv => kv.Value.Json),
                activos           = activos.Count,
                sinTurno          = activos.Count(x => x.Item4 == null),
                sinCentro         = activos.Count(x => x.Item2 == null),
                sinCentroSinTurno = activos.Count(x => x.Item2 == null && x.Item4 == null),
                matriz = matriz.Item1 == 0 ? null : new { id = matriz.Item1, nombre = matriz.Item2 },
                nombreCentro = NombreCentro,
                nombreTurno  = NombreTurno,
                centros = activos
                    .Where(x => x.Item2 != null && x.Item4 == null)
                    .GroupBy(x => (x.Item2!.Value, x.Item3))
                    .Select(g => new
                    {
                        id = g.Key.Item1,
                        centro = g.Key.Item2,
                        empleados = g.Count(),
                        conTurno = primeros.ContainsKey(g.Key.Item1)
                    })
                    .OrderBy(x => x.centro)
                    .ToList()
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[Asistencia/monitor]");
            return StatusCode(500, new { mensaje = "No se pudo cargar." });
        }
    }

    [HttpGet("picados")]
    public async Task<IActionResult> ObtenerPicadosAsync()
    {
        try
        {
            using var cn = Db();
            await cn.OpenAsync();
            if (!await TablaAsync(cn)) return SinTabla();
            // Each query is awaited before the next one starts, because both use the same
            // connection.
            var turnos = await TurnosAsync(cn);
            return Ok(new
            {
                turnos,
                centros = await CentrosAsync(cn)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[Asistencia/SeguimientoPicados]");
            return StatusCode(500, new { mensaje = "No se pudo cargar." });
        }
    }
}
