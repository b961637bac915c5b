/*
 * The state codes TicketEstados matches against (written from its callers): the upper-case codes the
 * help-desk tables store.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

public static partial class TicketEstados
{
    public const string Nuevo = "NUEVO";
    public const string Asignado = "ASIGNADO";
    public const string EnProceso = "EN_PROCESO";
    public const string SegundoNivel = "SEGUNDO_NIVEL";
    public const string EnEspera = "ESPERA";
    public const string EnEsperaCliente = "EN_ESPERA_CLIENTE";
    public const string PendienteConfirmacion = "PENDIENTE_CONFIRMACION";
    public const string Escalado = "ESCALADO";
    public const string Resuelto = "RESUELTO";
    public const string Cerrado = "CERRADO";
    public const string Cancelado = "CANCELADO";
}
