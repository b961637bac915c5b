/*
 * Holds one employee's pay slip for a fiscal year and period, split into earning, deduction and
 * other lines. Totals are re-summed from the lists on every read, and net pay uses the loaded
 * value when one is set.
 */
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public class NominaRecibo
{
    public string Empleado { get; set; } = "";
    public string Codigo { get; set; } = "";
    public int Ejercicio { get; set; }
    public int Periodo { get; set; }
    /// <summary>
    /// These lists start out empty, so the totals come to 0. Assigning null would make the LINQ
    /// sums throw.
    /// </summary>
    public List<NominaReciboLinea> Percepciones { get; set; } = new();
    public List<NominaReciboLinea> Deducciones { get; set; } = new();
    /// <summary>
    /// Lines here never enter either total or the derived net.
    /// </summary>
    public List<NominaReciboLinea> Otros { get; set; } = new();

    /// <summary>Total Percepciones.</summary>
    public decimal TotalPercepciones => Percepciones.Sum(l => l.Importe);
    /// <summary>Total Deducciones.</summary>
    public decimal TotalDeducciones => Deducciones.Sum(l => l.Importe);
    /// <summary>Neto cargado. Si no se carga, se deriva Percepciones menos Deducciones.</summary>
    public decimal? NetoN0 { get; set; }
    /// <summary>Neto a recibir.</summary>
    public decimal Neto => NetoN0 ?? TotalPercepciones - TotalDeducciones;
}
