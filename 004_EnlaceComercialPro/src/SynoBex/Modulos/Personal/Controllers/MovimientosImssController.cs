/*
 * Serves the recorded IMSS movements through an internal API, with access gated by the policy,
 * module, permission and personnel filters on the class. Its GET tabla (rows from the hidden
 * query nsg.dkad) repeated the fuller Tabla of MovimientosImssController.5.cs on the same route and
 * is merged into it. The nested classes define the DTO, row and summary shapes.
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
