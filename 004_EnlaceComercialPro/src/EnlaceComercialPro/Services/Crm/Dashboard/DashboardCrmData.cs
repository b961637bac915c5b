/*
 * Plain data containers for a CRM dashboard: DashboardCrmData groups one set of KPIs with four
 * lists of counts (by stage, status, day and seller), and none of these types holds any logic.
 */
namespace EnlaceComercialPro.Services.Crm.Dashboard;

public class DashboardKpis
{
    public int TotalProspectos { get; set; }
    public decimal PipelineValor { get; set; }
    public decimal PipelineForecast { get; set; }
    public int GanadosUltimoMes { get; set; }
    public decimal ValorGanadoUltimoMes { get; set; }
    public int TicketsAbiertos { get; set; }
    public int TicketsResueltosHoy { get; set; }
    public int ActividadesPendientes { get; set; }
    public int ActividadesVencidas { get; set; }
}

public class EtapaConteo
{
    public string Etapa { get; set; } = "";
    public int Conteo { get; set; }
    public decimal Valor { get; set; }
}

public class EstadoConteo
{
    public string Estado { get; set; } = "";
    public int Conteo { get; set; }
}

public class DiaConteo
{
    /// <summary>
    /// Dia is a text label, not a date, so its sorting and format are left to whatever code fills
    /// it.
    /// </summary>
    public string Dia { get; set; } = "";
    public int Conteo { get; set; }
}

public class VendedorRanking
{
    public string Vendedor { get; set; } = "";
    public int Ganados { get; set; }
    public decimal Valor { get; set; }
}

public class DashboardCrmData
{
    /// <summary>
    /// Kpis and every list start as empty instances, not null, so consumers can bind or iterate
    /// them even when nothing was loaded.
    /// </summary>
    public DashboardKpis Kpis { get; set; } = new();
    public List<EtapaConteo> PipelinePorEtapa { get; set; } = new();
    public List<EstadoConteo> TicketsPorEstado { get; set; } = new();
    public List<DiaConteo> ActividadesPorDia { get; set; } = new();
    public List<VendedorRanking> TopVendedores { get; set; } = new();
}
