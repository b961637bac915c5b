/*
 * Contract for online payment charges on invoices. It lists chargeable invoices over a month
 * window, creates and syncs a charge, processes a webhook payment by id and validates the webhook
 * signature from the signature, request id and data id headers. It also sends the payment link
 * through the email and WhatsApp services the caller passes in, registers the charge, and exposes
 * the current connection.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

namespace SynoBex.Modulos.Finanzas.Servicios.MercadoPago;

public interface IMpCobroService
{
    Task<List<MpFacturaCobrable>> ListarFacturasAsync(string? busqueda, int meses);
    Task<MpCobro?> CrearCobroAsync(int documentId, string usuario);
    Task<MpCobro?> SincronizarCobroAsync(int cobroId);
    Task<bool> ProcesarPagoWebhookAsync(long paymentId);
    bool ValidarFirmaWebhook(string? xSignature, string? xRequestId, string? dataId);
    bool WebhookSecretConfigurado { get; }
    Task<(bool ok, string mensaje)> EnviarLinkAsync(int cobroId, string canal, string? destino, string? usuario, string ip, SmtpEmailService smtp, IWhatsAppService wa);
    Task<MpRegistroResultado> RegistrarCobroBritevexAsync(int cobroId, string usuario, string? ip);
    /// <summary>Conexión con la que trabaja el cliente de pagos.</summary>
    string ConexionActual { get; }
}
