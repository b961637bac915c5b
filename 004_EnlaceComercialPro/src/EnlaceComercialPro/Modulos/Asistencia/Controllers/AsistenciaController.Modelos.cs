/*
 * Declares nested data-carrier types for the attendance controller; they hold properties only and
 * contain no logic. The public types mostly use nullable members, so a missing field stays null
 * instead of taking a type default. The internal types, the private type and the record are
 * visible only inside the assembly or inside the controller.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// Fecha is nullable, so an absent date arrives as null rather than DateTime.MinValue, and
    /// Eliminar is false unless set.
    /// </summary>
    public sealed class FestivoDto
    {
        public DateTime? Fecha { get; set; }
        public string? Nombre { get; set; }
        public bool Eliminar { get; set; }
    }

    /// <summary>
    /// Usuarios stays null when the field is absent, so null and an empty list are two distinct
    /// states.
    /// </summary>
    public sealed partial class EncargadosDto
    {
        public int CentroId { get; set; }
        public List<string>? Usuarios { get; set; }
    }

    /// <summary>Configuracion del asistente de incidencias manuales.</summary>
    public sealed partial class CfgManual
    {
        /// <summary>Quien AUTORIZA ("Coordinador o supervisor" o "Coordinador").</summary>
        public string Autoriza { get; set; } = "Coordinador o supervisor";
        /// <summary>Quien PUEDE SOLICITAR ("Todos" o "Coordinador o supervisor").</summary>
        public string Quien { get; set; } = "Coordinador o supervisor";
        /// <summary>Pueden solicitar incidencias para uno mismo.</summary>
        public bool Propia { get; set; }
        /// <summary>Dias hacia atrás que se permite registrar (no al futuro).</summary>
        public int Dias { get; set; } = 365;
        /// <summary>Permitir añadir de varios en varios días.</summary>
        public bool Masivo { get; set; } = true;
        /// <summary>Motivos a mostrar, uno por linea.</summary>
        public List<string> Motivos { get; set; } = new(MotivosBase);
        /// <summary>Comida: "Solo comida", "Solo jornada" o "Comida y jornada".</summary>
        public string Comida { get; set; } = "Solo jornada";
    }

    /// <summary>
    /// Unlike CfgManual, the text fields here are nullable with no defaults. Dias and Masivo repeat
    /// CfgManual's 365 and true initializers, so a System.Text.Json payload that omits them keeps
    /// those values.
    /// </summary>
    public sealed partial class CfgManualDto
    {
        public string? Autoriza { get; set; }
        public string? Quien { get; set; }
        public bool Propia { get; set; }
        public int Dias { get; set; } = 365;
        public bool Masivo { get; set; } = true;
        public List<string>? Motivos { get; set; }
        public string? Comida { get; set; }
    }

    /// <summary>
    /// A single Aceptar flag and a single Nota go with the whole Ids array, and Ids itself may be
    /// null.
    /// </summary>
    public sealed class RevisarLoteDto
    {
        public long[]? Ids { get; set; }
        public bool Aceptar { get; set; }
        public string? Nota { get; set; }
    }

    /// <summary>
    /// Ini and Fin bound a date range, which IdTipo, Tipo, Numero and Ejercicio label.
    /// </summary>
    internal sealed class PeriodoCierreFechas
    {
        public int IdTipo { get; set; }
        public string Tipo { get; set; } = "";
        public int Numero { get; set; }
        public int Ejercicio { get; set; }
        public DateTime Ini { get; set; }
        public DateTime Fin { get; set; }
        public bool EsSemanal { get; set; }
    }

    internal sealed class TipoPeriodoResumen
    {
        public int Id { get; set; }
        public string Nombre { get; set; } = "";
        public int Empleados { get; set; }
        public bool Actual { get; set; }
    }

    /// <summary>
    /// As a positional record, two instances with equal Fecha, TA and TB compare equal by value,
    /// with TA and TB compared by Turno's own equality.
    /// </summary>
    internal sealed record DiaPermuta(DateTime Fecha, AsistenciaCalculo.Turno TA, AsistenciaCalculo.Turno TB);

    public sealed partial class PermutaDto
    {
        public int ExpedienteA { get; set; }
        public int ExpedienteB { get; set; }
        /// <summary>
        /// Both range ends are nullable, so a missing Desde or Hasta arrives as null rather than a
        /// default date.
        /// </summary>
        public DateTime? Desde { get; set; }
        public DateTime? Hasta { get; set; }
        public string? Motivo { get; set; }
        /// <summary>Solo revisar el cruce (no crear la solicitud).</summary>
        public bool SoloRevisar { get; set; }
    }

    /// <summary>
    /// Aprobar is false unless the payload sets it, so an omitted flag reads as a refusal.
    /// </summary>
    public sealed class PermutaAccionDto
    {
        public int Id { get; set; }
        public bool Aprobar { get; set; }
        public string? Nota { get; set; }
    }

    /// <summary>
    /// Being private, only AsistenciaController can use it. PeriodoNumero, EnviadoIdPeriodo and
    /// CentroTrabajoId are nullable ints, so absent values stay null instead of zero.
    /// </summary>
    private sealed class CierreFila
    {
        public int Id { get; set; }
        public DateTime FechaInicio { get; set; }
        public string NominaDb { get; set; } = "";
        public int? PeriodoNumero { get; set; }
        public int? EnviadoIdPeriodo { get; set; }
        public string? Resumen { get; set; }
        public int? CentroTrabajoId { get; set; }
        public string? Estado { get; set; }
    }

    public sealed class FirmaDto
    {
        public int ExpedienteId { get; set; }
        public string? Estado { get; set; }
        public string? Nota { get; set; }
    }

    /// <summary>
    /// Counts and minute totals such as RetardoMin, He2Min and He3Min are plain ints with no unit
    /// conversion.
    /// </summary>
    public sealed partial class ResumenFila
    {
        public int Id { get; set; }
        public string Nombre { get; set; } = "";
        public string? Codigo { get; set; }
        public string? Centro { get; set; }
        public string? Turno { get; set; }
        public int Asistencias { get; set; }
        public int Faltas { get; set; }
        public int Retardos { get; set; }
        public int RetardoMin { get; set; }
        public int He2Min { get; set; }
        public int He3Min { get; set; }
        public int SalidasAnt { get; set; }
        public int ExcesosComida { get; set; }
        public int EnRevision { get; set; }
        /// <summary>
        /// Starts as an empty dictionary, so it is non-null unless a caller replaces it.
        /// </summary>
        public Dictionary<string, int> Incidencias { get; set; } = new();
    }
}
