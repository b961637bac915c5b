/*
 * The PO inbox states the inbox controller filters on (?estado=Recibida|Pendiente|Errores|ProcesadaErp),
 * written from its caller; the stored value is the name.
 */
namespace EnlaceComercialPro.Common;

public static class BuzonEstado
{
    public const string Recibida = "Recibida";
    public const string Pendiente = "Pendiente";
    public const string Errores = "Errores";
    public const string ProcesadaErp = "ProcesadaErp";
}
