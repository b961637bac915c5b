/*
 * Two read shapes for quoting from help desk tickets: a quote summary with folio, status, total
 * and creation time, and a per-ticket row that links a ticket to a prospect id, RFC, Razon and
 * closing justification.
 */
using System;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

/// <summary>Proyección ligera de cotización generada desde un ticket del Help Desk.</summary>
public class HelpDeskTicketCotizacion
{
    public int IdCotizacion { get; set; }
    public string? FolioWeb { get; set; }
    public string Estatus { get; set; }
    public decimal ImporteTotal { get; set; }
    /// <summary>
    /// Nullable, so a quote with no linked order carries null here.
    /// </summary>
    public int? IdPedidoGenerado { get; set; }
    public DateTime FechaCreacion { get; set; }
}

/// <summary>Fila agregada por ticket para el tab "Cotizar desde Ticket".</summary>
public class HelpDeskCotizarRow
{
    public int IdTicket { get; set; }
    public string Titulo { get; set; } = "";
    public int IdProspecto { get; set; }
    public string? RFC { get; set; }
    public string? Razon { get; set; }
    public string? CierreJustificacion { get; set; }
}
