namespace EnlaceComercialPro.Helpers;

// Written from HelpDeskController: the closing types the repository accepts and the support role of the
// help-desk policies.
public static class HelpdeskConstants
{
    public const string TipoCierreNormal = EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Estados.EstadosTicket.Cerrado;
    public const string TipoCierreAduana = EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Estados.EstadosTicket.Cancelado;
    public const string RoleSoporte = "Soporte";
}
