/*
 * Plain settable data classes with no logic; the support, post-sale and marketing shapes each nest
 * lists of smaller row classes, and every string starts empty and every list starts as a new empty
 * list, so a freshly built object has no nulls except in members declared nullable.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Panorama
{
    public class PanoramaEtapa
    {
        /// <summary>
        /// Defaults to an empty string rather than null, as every non-nullable string in these
        /// classes does.
        /// </summary>
        public string  Etapa { get; set; } = "";
        public int     Conteo { get; set; }
        public decimal Valor { get; set; }
    }

    public class PanoramaEmbudoPaso
    {
        public string Etapa { get; set; } = "";
        /// <summary>
        /// Nullable, unlike Etapa, so a step can carry its key without a name.
        /// </summary>
        public string? Nombre { get; set; }
        public int Conteo { get; set; }
        public double TasaPct { get; set; }
    }

    public class PanoramaPunto
    {
        /// <summary>
        /// Held as a string, so its date format is whatever the code filling it chooses.
        /// </summary>
        public string  Fecha { get; set; } = "";
        public decimal Valor { get; set; }
    }

    public class PanoramaTopVendedor
    {
        public string  Vendedor { get; set; } = "";
        public int     Ganados { get; set; }
        public decimal Valor { get; set; }
    }

    public class PanoramaSoporte
    {
        public int    TicketsAbiertos { get; set; }
        public int    ResueltosHoy    { get; set; }
        /// <summary>
        /// Nullable, so an absent figure stays distinct from zero; CsatPromedio below is not
        /// nullable and reads 0 when unset.
        /// </summary>
        public double? SlaCumplimientoPct { get; set; }
        public int    SlaVencido      { get; set; }
        public double? PrimeraRespuestaMin { get; set; }
        public double CsatPromedio    { get; set; }
        public int    Reabiertos      { get; set; }
        /// <summary>
        /// Starts as an empty list, so items can be added without a null check.
        /// </summary>
        public List<PanoramaEstado> TicketsPorEstado { get; set; } = new();
        public List<PanoramaCanal>  PorCanal { get; set; } = new();
    }

    public class PanoramaEstado
    {
        public string Estado { get; set; } = "";
        public int    Conteo { get; set; }
    }

    public class PanoramaCanal
    {
        public string Canal  { get; set; } = "";
        public int    Conteo { get; set; }
    }

    public class PanoramaPostVenta
    {
        /// <summary>
        /// Kept apart from the counts, which default to zero, so a zero alone does not show whether
        /// this section was filled.
        /// </summary>
        public bool Disponible { get; set; }
        public int LicenciasPorVencer { get; set; }
        public int PolizasPorVencer   { get; set; }
        public decimal IngresoMensualProyectado { get; set; }
        public decimal IngresoAnualProyectado   { get; set; }
        public List<PanoramaVencimiento> ProximosVencimientos { get; set; } = new();
    }

    public class PanoramaVencimiento
    {
        public string Tipo   { get; set; } = "";
        public string Empresa { get; set; } = "";
        public string Detalle { get; set; } = "";
        public int    DiasRestantes { get; set; }
    }

    public class PanoramaMarketing
    {
        public bool   Disponible { get; set; }
        public int    TotalLeads { get; set; }
        public int    TotalGanados { get; set; }
        public double TasaConversion { get; set; }
        /// <summary>
        /// Same name as the list in PanoramaSoporte but a different element type, holding lead and
        /// won counts per channel.
        /// </summary>
        public List<PanoramaCanalLead> PorCanal { get; set; } = new();
    }

    public class PanoramaCanalLead
    {
        public string Canal    { get; set; } = "";
        public int    Leads    { get; set; }
        public int    Ganados  { get; set; }
    }

    public class PanoramaScope
    {
        public bool EsGerencia { get; set; }
        /// <summary>
        /// Nullable and null by default, unlike the other strings in these classes.
        /// </summary>
        public string? SoloDe { get; set; }
        public bool VeTodoPostVenta { get; set; }
    }
}
