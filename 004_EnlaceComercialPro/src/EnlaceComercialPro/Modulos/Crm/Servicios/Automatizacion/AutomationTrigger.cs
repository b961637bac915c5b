/*
 * Trigger names the quotations fire on the automation engine, written from their callers; the
 * values are those the older quotations controller fires.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;

public static class AutomationTrigger
{
    public const string CotizacionAprobada = "COTIZACION_APROBADA";
    public const string CotizacionRechazada = "COTIZACION_RECHAZADA";
}
