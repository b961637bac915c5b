/*
 * Serves two read-only attendance endpoints. Each opens a SQL connection, checks that its tables
 * exist before querying, and shapes the rows into anonymous JSON objects. Any exception is logged
 * and answered with a generic 500 response.
 */
#nullable disable
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>Empleados (alcance) con su horario: el turno del trabajador o, a falta de él, el de su centro.</summary>
    [HttpGet("empleados")]
    public async Task<IActionResult> Empleados([FromQuery(Name = "expediente")] int? expedienteId)
    {
        try
        {
            using SqlConnection cn = Db();
            await cn.OpenAsync();
            // When the required table is missing, the endpoint returns SinTabla's response without
            // running the queries.
            if (!await TablaAsync(cn)) return SinTabla();
            var alcance = await AlcanceAsync(cn);
            var filas = await SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ConTurnoAsync(cn, expedienteId);
            // A null scope leaves every row in the list. Any other scope keeps only ids it
            // contains, so an empty scope returns an empty list.
            if (alcance != null) filas = filas.Where(x => alcance.Contains(x.Id)).ToList();
            // turnoOtroCentro is true only when the shift and both centre ids are present and the
            // ids differ. For example, CentroId 3 with TurnoCentroId 7 gives true, and a null
            // TurnoCentroId gives false.
            return Ok(filas.Select(x => new
            {
                id = x.Id,
                nombre = x.Nombre,
                centroId = x.CentroId,
                centro = x.Centro,
                departamento = x.Departamento,
                turnoId = x.TurnoId,
                turno = x.Turno,
                horario = x.Turno == null ? null : Hhmm(x.Entrada) + " - " + Hhmm(x.Salida),
                turnoOtroCentro = x.TurnoId != null && x.TurnoCentroId != null && x.TurnoCentroId != x.CentroId,
                turnoPlanta = x.TurnoPlanta,
                horarioPlanta = x.TurnoPlanta == null ? null : Hhmm(x.PlantaEntrada) + " - " + Hhmm(x.PlantaSalida),
            }));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[Asistencia] Empleados");
            // The exception detail stays in the log, and the client only receives the fixed
            // message.
            return StatusCode(500, new { mensaje = "Error." });
        }
    }

    [HttpGet("departamentos")]
    public async Task<IActionResult> DepartamentosCentro()
    {
        try
        {
            using SqlConnection cn = Db();
            await cn.OpenAsync();
            if (!await TablasIncidenciasAsync(cn)) return SinTabla();
            // A department is attached to a grouping when its name starts, case-insensitively,
            // with the grouping name followed by " -". For example, "NORTE - Almacén" falls under
            // "Norte".
            List<(int codigo, string nombre)> enc = await CatalogoClave.ListarAsync(cn, 5);
            List<(int codigo, string nombre)> dep = await CatalogoClave.ListarAsync(cn, 4);
            using SqlConnection db = DbIdentidad();
            // Ungrouped users are read through the identity connection, and a null Empresa is
            // passed as an empty string.
            return Ok(new
            {
                centros = enc.Select(x => new { codigo = x.codigo, nombre = x.nombre, departamentos = dep.Where(d => d.nombre.StartsWith(x.nombre + " -", StringComparison.OrdinalIgnoreCase)).Select(d => d.nombre).OrderBy(n => n) }),
                usuarios = await AsistenciaDepartamento.SinEncuadramientoAsync(db, _personal.Empresa ?? "", 6),
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[Asistencia] DepartamentosCentro");
            return StatusCode(500, new { mensaje = "Error." });
        }
    }
}
