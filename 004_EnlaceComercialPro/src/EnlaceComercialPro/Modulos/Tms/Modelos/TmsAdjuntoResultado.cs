/*
 * Reports the result of attaching an expense invoice; Ok starts true, so a new instance reports
 * success unless set false.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class TmsAdjuntoResultado
{
    private bool ok = true;

    public bool Ok { get => ok; set => ok = value; }
    public int GastoId { get; set; }
    public string? Concepto { get; set; }
    public decimal Importe { get; set; }
    public bool Conciliado { get; set; }
    public string? Uuid { get; set; }
    public string? Emisor { get; set; }
    public string? Mensaje { get; set; }
}
