/*
 * Plain result shapes for the CRM dashboard: DashboardCrmData holds the KPI block, the per-stage,
 * per-state and per-day counts and the seller ranking, plus the names of sections that failed to
 * load. Every list and Kpis start non-null, so a section that fails stays empty rather than null.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dashboard;

public class DashboardCrmData
{
    public DashboardKpis Kpis { get; set; } = new();
    /// <summary>
    /// Valor here is the probability-weighted amount per stage, not the raw estimated total.
    /// </summary>
    public List<EtapaConteo> PipelinePorEtapa { get; set; } = new();
    public List<EstadoConteo> TicketsPorEstado { get; set; } = new();
    public List<DiaConteo> ActividadesPorDia { get; set; } = new();
    /// <summary>
    /// Filled only for the team-wide view and stays empty when a single seller is selected.
    /// </summary>
    public List<VendedorRanking> TopVendedores { get; set; } = new();
    /// <summary>Indica si el panel es de todos los usuarios (Gerencia) o de un solo comercial.</summary>
    public bool EsGerencia { get; set; }
    /// <summary>Avisos por sección — un fallo parcial no tumba todo el panel.</summary>
    public List<string> Avisos { get; set; } = new();
}

public class DashboardKpis
{
    /// <summary>
    /// The service fills this from a count of crm_clientes rows.
    /// </summary>
    public int TotalProspectos { get; set; }
    public int ProspectosAbiertos { get; set; }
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
    public string Dia { get; set; } = "";   // yyyy-MM-dd
    public int Conteo { get; set; }
}

public class VendedorRanking
{
    public string Vendedor { get; set; } = "";
    public int Ganados { get; set; }
    public decimal Valor { get; set; }
}
