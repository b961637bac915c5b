/*
 * Request bodies for the attendance controller, declared as nested classes with no behaviour.
 * Defaults come only from property initialisers, and two of them read constants from
 * SesionesAsistencia.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    public sealed class PersonaTurnoDto { public int ExpedienteId { get; set; } public int Turno { get; set; } }
    public sealed class DeptoTurnosDto
    {
        public string Departamento { get; set; } = null!;
        /// <summary>
        /// The null! initialiser only silences the nullable warning, so the list can still be null
        /// when a body omits it.
        /// </summary>
        public List<TurnoDeptoDto> Turnos { get; set; } = null!;
        /// <summary>
        /// Unlike Turnos, this list is nullable, so consumers must handle it being absent.
        /// </summary>
        public List<PersonaTurnoDto>? Personas { get; set; }
    }
    // Vigencia: Desde/Motivo opcionales
    public sealed class TurnosDeptoDto
    {
        public int CentroId { get; set; }
        public List<DeptoTurnosDto> Deptos { get; set; } = null!;
        public DateTime? Desde { get; set; }
        public string? Motivo { get; set; }
        public bool SoloRevisar { get; set; }
    }
    public sealed class TurnosExcelDto { public string Texto { get; set; } = null!; }

    public sealed class AplicarExcelDto
    {
        public List<TurnoXlFila>? Filas { get; set; }
        public DateTime? Desde { get; set; }
        public string? Motivo { get; set; }
    }
    public sealed class TurnoXlFila
    {
        public int ExpedienteId { get; set; }
        public int TurnoId { get; set; }
        /// <summary>
        /// Optional, whereas TurnoId is a plain int that defaults to 0 when missing.
        /// </summary>
        public TurnoDeptoDto? Nuevo { get; set; }
    }
    public sealed class CfgWaDto
    {
        public bool Activo { get; set; }
        /// <summary>
        /// These initialisers apply when a body leaves a field out, for example 3 minutes and GPS
        /// required.
        /// </summary>
        public int Minutos { get; set; } = 3;
        /// <summary>
        /// Changing the SesionesAsistencia constants changes these defaults too.
        /// </summary>
        public int Radio { get; set; } = SesionesAsistencia.RadioDefPlanta;
        public int PrecisionMax { get; set; } = SesionesAsistencia.PrecisionMaxDef;
        public bool GeoBloquear { get; set; }
        public bool GpsObligatorio { get; set; } = true;
        public bool RecActivo { get; set; }
        public int RecMin { get; set; } = 30;
    }

    public sealed class RelayActivarDto { public string LicenseKey { get; set; } = null!; }

    public sealed class EnlaceDto { public int ExpedienteId { get; set; } public string Tipo { get; set; } = null!; public bool Enviar { get; set; } }
    public sealed class ZonaDto { public string Zona { get; set; } = null!; }
}
