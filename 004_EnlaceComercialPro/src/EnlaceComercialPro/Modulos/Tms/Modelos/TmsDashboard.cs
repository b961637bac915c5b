/*
 * Holds the figures a trip dashboard shows: trips by stage, the amount still to invoice, units and
 * drivers in total and on route, the month's trips, income and profit, documents expired or near
 * expiry, and a list of per-status counts.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class TmsDashboard
{
    public int TotalViajes { get; set; }
    public int Proyectados { get; set; }
    public int EnCurso { get; set; }
    public int Cerrados { get; set; }
    public int PorFacturar { get; set; }
    public decimal MontoPorFacturar { get; set; }

    public int UnidadesTotal { get; set; }
    public int UnidadesEnRuta { get; set; }
    public int OperadoresTotal { get; set; }
    public int OperadoresEnRuta { get; set; }

    public int ViajesMes { get; set; }
    public decimal IngresoMes { get; set; }
    public decimal UtilidadMes { get; set; }

    public List<TmsEstadoConteo> PorEstado { get; set; } = new();
    public int DocsVencidos { get; set; }
    public int DocsPorVencer { get; set; }
}

public sealed class TmsEstadoConteo
{
    public string? Estado { get; set; }
    /// <summary>
    /// Count paired with Estado; Estado is nullable, so consumers must handle an entry with no
    /// status.
    /// </summary>
    public int N { get; set; }
}
