/*
 * Holds the figures for a client's dashboard: billing for the month, pending balance, number of
 * pending counter-receipts and overdue total, plus lists of recent movements and notices. Both
 * lists start empty, so readers can iterate them without null checks.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Models
{
    public class DashboardClienteMetrics
    {
        public decimal FacturadoMes { get; set; }
        public decimal SaldoPendiente { get; set; }
        public int ContraRecibosPendientes { get; set; }
        public decimal TotalVencido { get; set; }
        public List<MovimientoReciente> MovimientosRecientes { get; set; } = new();
        public List<Aviso> Avisos { get; set; } = new();
    }

    public class Aviso
    {
        public int Id { get; set; }
        public string Titulo { get; set; } = string.Empty;
        public string Contenido { get; set; } = string.Empty;
        public DateTime FechaPublicacion { get; set; }
        public bool Activo { get; set; }
        public int Prioridad { get; set; }
    }
}
