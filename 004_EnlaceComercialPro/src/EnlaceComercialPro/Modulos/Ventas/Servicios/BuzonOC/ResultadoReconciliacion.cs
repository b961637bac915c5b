/*
 * Result of the PO inbox's per-entry reconciliation (IBuzonOCService.ReconciliarExpedienteAsync),
 * in the namespace its caller names; no caller reads it.
 */
namespace EnlaceComercialPro.Services.NextIA;

public class ResultadoReconciliacion
{
    public int IdEntrante { get; set; }
    public string? Estado { get; set; }
    public string? Motivo { get; set; }
}
