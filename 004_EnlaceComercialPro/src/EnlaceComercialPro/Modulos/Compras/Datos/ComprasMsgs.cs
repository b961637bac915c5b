/*
 * Compile-only stand-ins for the message/field table ComprasMsgs and the statement holder
 * SDKSexyQueries that the Bitacora piece of ComprasFlujoController names: their contents are not in the
 * source, so every member answers "" (the audit texts, the reschedule log entry and the CFDI import
 * and status-mirror statements don't run here).
 */
namespace EnlaceComercialPro.Modulos.Compras;

internal static class ComprasMsgs
{
    internal const string CF_BitacoraAccionFallo = "";
    internal const string CF_ReflejarEstatusFallo = "";
    internal const string CF_ExtensionXml = "";
    internal const string CF_ImportarCfdiFallo = "";
    internal const string CF_CampoDocumentId = "";
    internal const string CF_CampoMensaje = "";
    internal const string CF_AccionReprogramarPago = "";
    internal const string CF_DetalleReprogramarPago = "";
}

internal static class SDKSexyQueries
{
    internal const string POPF_ReflejarEstatus = "";
    internal const string CFDI_ExisteUuid = "";
    internal const string CFDI_InsertarDocSat = "";
    internal const string CFDI_ClaveProdServ = "";
    internal const string CFDI_ClaveUnidad = "";
    internal const string CFDI_InsertarConcepto = "";
}
