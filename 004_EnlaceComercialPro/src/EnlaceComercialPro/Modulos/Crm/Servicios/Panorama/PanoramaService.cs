/*
 * Data models for a CRM dashboard summary. PanoramaCrmData groups metadata, sales, support,
 * post-sale and marketing sections, each initialized to a new instance so consumers never meet a
 * null section.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Panorama
{
    public class PanoramaCrmData
    {
        public PanoramaMeta Meta { get; set; } = new();
        public PanoramaVentas Ventas { get; set; } = new();
        public PanoramaSoporte Soporte { get; set; } = new();
        public PanoramaPostVenta PostVenta { get; set; } = new();
        public PanoramaMarketing Marketing { get; set; } = new();
    }

    public class PanoramaMeta
    {
        public bool EsGerencia { get; set; }
        public string Scope { get; set; } = "";
        /// <summary>
        /// Defaults to 30 when not set.
        /// </summary>
        public int Dias { get; set; } = 30;
        public string GeneradoEn { get; set; } = "";
        /// <summary>
        /// Starts as an empty list rather than null.
        /// </summary>
        public List<string> Avisos { get; set; } = new();
    }

    public class PanoramaVentas
    {
        public decimal PipelineAbierto { get; set; }
        public decimal ForecastPonderado { get; set; }
        public decimal GanadoValor { get; set; }
        public int GanadoCount { get; set; }
        public int ProspectosActivos { get; set; }
        public int ActividadesPendientes { get; set; }
        public int ActividadesVencidas { get; set; }
        /// <summary>
        /// These lists start empty, so System.Text.Json writes them as empty arrays rather than
        /// null when nothing is added.
        /// </summary>
        public List<PanoramaEtapa> PipelinePorEtapa { get; set; } = new();
        public List<PanoramaEmbudoPaso> Embudo { get; set; } = new();
        public List<PanoramaPunto> TendenciaPipeline { get; set; } = new();
        public List<PanoramaTopVendedor> TopVendedores { get; set; } = new();
    }
}
