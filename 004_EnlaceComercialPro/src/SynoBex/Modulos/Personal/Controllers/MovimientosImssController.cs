/*
 * Serves the recorded IMSS movements through an internal API, with access gated by the policy,
 * module, permission and personnel filters on the class. Tabla opens a connection and checks that
 * the table exists. It then derives two flags from Despacho.ExisteTablaAsync and passes them, with the connection,
 * to Despacho.MovimientosImssAsync, returning whatever rows come back; it is [NonAction] because the fuller Tabla of
 * MovimientosImssController.Pendientes.cs serves GET tabla. The nested classes define the DTO, row and
 * summary shapes.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// API de los movimientos IMSS.
/// </summary>
public partial class MovimientosImssController : ControllerBase
{
    public sealed partial class MovimientoDto
    {
        /// <summary>
        /// Every field except Confirmado is nullable, and FechaMovimiento is optional here while
        /// FilaMovimiento requires it.
        /// </summary>
        public DateTime? FechaMovimiento { get; set; }
        public string? Umf { get; set; }
        public string? ClaveTrabajador { get; set; }
        public string? CausaBaja { get; set; }
        public string? Notas { get; set; }
        public string? Rfc { get; set; }
        public string? CodigoPostal { get; set; }
        public string? Ocupacion { get; set; }
        /// <summary>
        /// Being non-nullable, it reads false unless set.
        /// </summary>
        public bool Confirmado { get; set; }
    }

    /// <summary>
    /// GET /api/movimientos-imss/tabla. 200 [] si la tabla no existe.
    /// Devuelve filas crudas.
    /// </summary>
    [NonAction]
    [HttpGet("tabla")]
    public async Task<IActionResult> Tabla()
    {
        try
        {
            // The using declaration disposes the connection when the try block exits, whether by
            // return or by exception.
            using var cn = Db();
            // A missing table gives 200 with an empty JSON array instead of an error.
            if (!await TablaAsync(cn))
                return Ok(Array.Empty<object>());

            var firmadosRemoto = await Despacho.ExisteTablaAsync(cn, (int)nsh.dltr(45));
            bool firmadosLocal = firmadosRemoto;
            // The second check runs only when the first returns true, so firmadosLocal is true
            // only when both calls are; a false first result skips the second call and leaves both
            // flags false.
            if (firmadosLocal)
                firmadosLocal = await Despacho.ExisteTablaAsync(cn, (int)nsh.dltr(46));
            var filas = await Despacho.MovimientosImssAsync(cn, firmadosRemoto, firmadosLocal, 0);
            return Ok(filas);
        }
        catch (Exception ex)
        {
            // Any failure, including one in Db() or TablaAsync, is logged with its exception, and
            // the client gets only the fixed message.
            _log.LogError(ex, nsj.dltz(21438));
            return StatusCode((int)nsh.dltr(5341), new { mensaje = nsj.dltz(12893) });
        }
    }

    /// <summary>
    /// Required strings start as "", so a default-constructed row never holds null in them.
    /// </summary>
    private sealed class FilaMovimiento
    {
        public int Id { get; set; }
        public string TipoMovimiento { get; set; } = "";
        public string RegistroPatronal { get; set; } = "";
        public string Nss { get; set; } = "";
        public string? ApellidoPaterno { get; set; }
        public string? ApellidoMaterno { get; set; }
        public string Nombre { get; set; } = "";
        public string? Curp { get; set; }
        public decimal? Sbc { get; set; }
        public byte? TipoTrabajador { get; set; }
        public byte? TipoSalario { get; set; }
        public byte? Jornada { get; set; }
        public DateTime FechaMovimiento { get; set; }
        public string? Umf { get; set; }
        public string? ClaveTrabajador { get; set; }
        public string? CausaBaja { get; set; }
        public string Estatus { get; set; } = "";
        public int? DispmagId { get; set; }
        public long? Lote { get; set; }
        public string? ErrorImss { get; set; }
        public string? Notas { get; set; }
        public string? CreadoPor { get; set; }
        public DateTime CreadoEl { get; set; }
        public string Guia { get; set; } = "";
        public string? Rfc { get; set; }
        public string? CodigoPostal { get; set; }
        public string? Ocupacion { get; set; }
    }

    private sealed class ResumenZip
    {
        public int NumLotes;
        public int NumConstancias;
        /// <summary>
        /// The lists are get-only, but their contents can still change.
        /// </summary>
        public List<ValueTuple<string, string, bool>> Archivos { get; } = new List<ValueTuple<string, string, bool>>();
        public List<string> Omitidos { get; } = new List<string>();
        public List<string> Incluidos { get; } = new List<string>();
        public List<string> Pasos { get; } = new List<string>();
        /// <summary>
        /// True only when both counts are zero: 0 and 0 gives true, 2 and 0 gives false.
        /// </summary>
        public bool Vacio => NumLotes + NumConstancias == 0;
    }
}
