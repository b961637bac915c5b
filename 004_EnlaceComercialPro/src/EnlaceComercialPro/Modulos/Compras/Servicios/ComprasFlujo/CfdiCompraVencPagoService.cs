/*
 * Due-date alert of supplier invoices (CxpAlertas). The caller asks it statically, without the
 * company's connection or mail settings, and the alert's state store (KV CtrlPagos::AvisoVenc) is not
 * in the source: it reports that it cannot evaluate, and the caller returns that message.
 */
namespace EnlaceComercialPro.Services;

public static class CfdiCompraVencPagoService
{
    public static Task<bool> EvaluarAlertaAsync() =>
        Task.FromException<bool>(new InvalidOperationException("La alerta de vencimientos no tiene conexión de empresa ni correo configurados."));
}
