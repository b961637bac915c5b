/*
 * Plain data holders for CRM report results: time-series points, funnel stages, time spent per
 * stage and anomaly records. They contain no logic, and their string properties start as empty
 * strings rather than null.
 */
using System;

namespace EnlaceComercialPro.Services.Crm.Reportes
{
    public class TendenciaPuntoDto
    {
        public DateTime Fecha { get; set; }
        public decimal Valor { get; set; }
    }

    public class FunnelEtapaDto
    {
        public string Etapa { get; set; } = "";
        public string Nombre { get; set; } = "";
        public int Cantidad { get; set; }
        public decimal TasaConversion { get; set; }
    }

    public class TiempoEnEtapaDto
    {
        public string Etapa { get; set; } = "";
        public string Nombre { get; set; } = "";
        public int Prospectos { get; set; }
        public decimal PromedioDias { get; set; }
        public int MaxDias { get; set; }
    }

    public class AnomaliaDto
    {
        public DateTime Fecha { get; set; }
        public decimal Valor { get; set; }
        public decimal Media { get; set; }
        public decimal DesviacionEstandar { get; set; }
        /// <summary>
        /// Only stored here; nothing in these classes derives it from Valor, Media and
        /// DesviacionEstandar or checks that they agree.
        /// </summary>
        public decimal ZScore { get; set; }
        public string Severidad { get; set; } = "";
    }
}
