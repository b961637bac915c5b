/*
 * Immutable reply carrying the invoicing bridge's outcome flags, messages, folio and document id.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public sealed record RespuestaBridgeFactura(
    bool Ok,
    bool Legible,
    string? Mensaje,
    string? MensajeBridge,
    string? Folio,
    long DocumentId);
