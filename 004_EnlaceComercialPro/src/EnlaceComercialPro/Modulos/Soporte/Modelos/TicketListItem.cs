/*
 * Defines the ticket list row and the filter used to query that list. The row carries the ticket's
 * header fields, its escalation level and team, and flags for a linked quote, order and close
 * confirmation, so the list can show these directly. The filter's nullable fields narrow the list,
 * and Limite caps how many rows are requested.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    /// <summary>Fila de la lista de tickets (bandeja / Mis tickets).</summary>
    public class TicketListItem
    {
        public int IdTicket { get; set; }
        public int IdProspecto { get; set; }
        public string ProspectoNombre { get; set; } = "";
        /// <summary>
        /// Nullable, unlike ProspectoNombre, which defaults to an empty string.
        /// </summary>
        public string? ProspectoEmpresa { get; set; }
        public string Titulo { get; set; } = "";
        /// <summary>
        /// Prioridad and Estado default to their own property names as text ("Prioridad" and
        /// "Estado") through nameof.
        /// </summary>
        public string Prioridad { get; set; } = nameof(Prioridad);
        public string Estado { get; set; } = nameof(Estado);
        public string? AsignadoA { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime? FechaCierre { get; set; }
        public DateTime? SLA_Vencimiento { get; set; }
        public string CreadoPor { get; set; } = "";
        /// <summary>1, 2 o 3 según quién atendió (null = no atendido aún)</summary>
        public int? Nivel { get; set; }
        /// <summary>
        /// Team id and team name are both nullable and are set independently of each other.
        /// </summary>
        public int? IdEquipo { get; set; }
        public string? EquipoNombre { get; set; }
        /// <summary>Si el ticket tiene o tuvo una cotización ligada (activa o ya descartada)</summary>
        public bool TieneCotizacion { get; set; }
        /// <summary>Primer pedido (orden de compra) ligado al ticket, si hay</summary>
        public int? IdPedido { get; set; }
        /// <summary>Si el pedido ligado ya fue facturado</summary>
        public bool Facturado { get; set; }
        /// <summary>Si el pedido ligado se rechazó</summary>
        public bool Rechazado { get; set; }
        /// <summary>Confirmación de cierre pendiente de validación del agente</summary>
        public bool EsperandoConfirmacion { get; set; }
        /// <summary>Último resultado de confirmación-de-cierre registrado (Resolvio/NoResolvio), sin necesidad de abrir el detalle</summary>
        public string? ConfirmacionResultado { get; set; }
        /// <summary>Fecha del último resultado registrado</summary>
        public DateTime? FechaConfirmacion { get; set; }
    }

    /// <summary>Filtros de la lista de tickets.</summary>
    public class TicketListFilter
    {
        public string? Estado { get; set; }
        public string? Prioridad { get; set; }
        public string? AsignadoA { get; set; }
        public string? Texto { get; set; }
        /// <summary>Filtrar por nivel de escalamiento (1, 2 o 3; 0 = "Pendiente" sin nivel).</summary>
        public int? Nivel { get; set; }
        /// <summary>Filtrar por fecha de creación del ticket (rango inclusivo, día completo).</summary>
        public DateTime? Desde { get; set; }
        /// <summary>
        /// Pairs with Desde as the end of the creation-date range.
        /// </summary>
        public DateTime? Hasta { get; set; }
        /// <summary>
        /// Row cap for one query, 200 unless the caller sets another value.
        /// </summary>
        public int Limite { get; set; } = 200;
    }
}
