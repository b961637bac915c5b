/*
 * Nested data shapes for the import, declared inside the partial controller: mutable row classes
 * for an import batch and an absence period, and immutable positional records for movements and
 * incidents.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using static EnlaceComercialPro.Modulos.Nomina.Servicios.CierresCombinados;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    /// <summary>
    /// Settable properties let one instance be filled field by field; the period, plant and payroll
    /// targets are nullable, so a batch can exist before they are known.
    /// </summary>
    private sealed class ImportacionFila
    {
        public int Id { get; set; }
        /// <summary>
        /// Initialised to an empty string so reading the status never yields null.
        /// </summary>
        public string Estado { get; set; } = "";
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public int? CentroTrabajoId { get; set; }
        public string? Planta { get; set; }
        public string? NominaDb { get; set; }
        public int? Ejercicio { get; set; }
        public int? PeriodoNumero { get; set; }
        public int? IdTipoPeriodo { get; set; }
        public string? ArchivoDH { get; set; }
        public string? ArchivoPD { get; set; }
        public string? Resumen { get; set; }
        public DateTime? EnviadoNominaEl { get; set; }
        public string? EnviadoNominaPor { get; set; }
    }

    /// <summary>
    /// As records these compare by value, so two movements with identical fields are equal.
    /// </summary>
    public partial record MovFit(string codigo, int numero, char tipo, decimal importe);
    /// <summary>
    /// Unlike MovFit, each incident carries its own date.
    /// </summary>
    public partial record IncFit(string codigo, string nombre, decimal valor, DateTime fecha);

    /// <summary>
    /// Ties a typed date range to one ExpedienteId; Folio may be absent.
    /// </summary>
    private sealed class AusenciaFila
    {
        public int Id { get; set; }
        public int ExpedienteId { get; set; }
        public string Tipo { get; set; } = "";
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public string? Folio { get; set; }
    }
}
