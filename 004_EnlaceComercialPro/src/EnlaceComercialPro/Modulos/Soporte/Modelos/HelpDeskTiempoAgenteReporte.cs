/*
 * One agent's report totals: minutes logged, billable minutes and number of tickets.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskTiempoAgenteReporte
{
    public string Agente { get; set; } = "";
    public int MinutosTotal { get; set; }
    public int MinutosFacturables { get; set; }
    public int Tickets { get; set; }
}
