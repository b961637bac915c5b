/*
 * The ticket states HelpDeskRepository and HelpDeskController write and compare, as the upper-case
 * codes the help-desk tables store (written from their callers).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Estados;

public static class EstadosTicket
{
    public const string Abierto = "ABIERTO";
    public const string Asignado = "ASIGNADO";
    public const string EnProceso = "EN_PROCESO";
    public const string EsperandoCliente = "EN_ESPERA_CLIENTE";
    public const string Resuelto = "RESUELTO";
    public const string Rechazado = "RECHAZADO";
    public const string PendienteCierre = "PENDIENTE_CIERRE";
    public const string Cerrado = "CERRADO";
    public const string Cancelado = "CANCELADO";
}
