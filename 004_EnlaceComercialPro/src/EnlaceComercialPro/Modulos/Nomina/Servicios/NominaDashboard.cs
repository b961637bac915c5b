/*
 * Holds the payroll reports panel's aggregates: KPIs, per-department counts, period totals and the
 * next and last computed periods.
 */
using System.Collections.Generic;
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>Agregados del panel de Informes de nómina.</summary>
public class NominaDashboard
{
    /// <summary>
    /// KPIs default to all zeros so an empty panel still has values, while both period properties
    /// stay null when none is set.
    /// </summary>
    public NominaDashKpis Kpis { get; set; } = new(0, 0, 0, 0, 0m, 0m, 0m, 0m, 0m, 0, 0, 0);
    public List<NominaDeptoConteo> PorDepartamento { get; set; } = new();
    public List<NominaPeriodoTotales> Periodos { get; set; } = new();
    public NominaPeriodoTotales? ProximoPeriodo { get; set; }
    public NominaPeriodoTotales? UltimoCalculado { get; set; }
}
