/*
 * Contract for the Mercado Pago client: a Configurado flag, creating a checkout preference,
 * fetching a payment by id, and searching payments by external reference.
 */
using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

namespace SynoBex.Modulos.Finanzas.Servicios.MercadoPago;

public interface IMercadoPagoClient
{
    bool Configurado { get; }
    Task<MpPreferencia?> CrearPreferenciaAsync(string titulo, decimal monto, string moneda, string externalReference, string? notificationUrl, string? backUrl);
    Task<MpPago?> ObtenerPagoAsync(long paymentId);
    Task<List<MpPago>> BuscarPagosPorReferenciaAsync(string externalReference);
}
