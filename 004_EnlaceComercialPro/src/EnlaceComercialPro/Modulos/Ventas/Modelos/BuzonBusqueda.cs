/*
 * Filter and page of the PO inbox search (api/buzon-oc/buscar), written from their callers.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

public class BuzonBusquedaFiltro
{
    public string? Estado { get; set; }
    public string? Texto { get; set; }
    public DateTime? Desde { get; set; }
    public DateTime? Hasta { get; set; }
    public int Offset { get; set; }
    public int Limit { get; set; } = 50;
}

public class BuzonBusquedaResultado
{
    public List<BuzonEntradaResumen> Items { get; set; } = new();
    public int Total { get; set; }
    public int Offset { get; set; }
    public int Limit { get; set; }
}
