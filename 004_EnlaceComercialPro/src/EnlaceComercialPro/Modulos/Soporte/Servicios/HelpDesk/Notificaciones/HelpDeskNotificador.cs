/*
 * The help-desk mail events whose templates PlantillaCorreoService lists, saves and renders
 * (written from its callers). The survey event is the key CsatTriggerService renders ("Encuesta").
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

public static class HelpDeskNotificador
{
    public const string EvAlta = "Alta";
    public const string EvAsignado = "Asignado";
    public const string EvSLA = "SLA";
    public const string EvRechazado = "Rechazado";
    public const string EvSatisfaccion = "Encuesta";
    public const string EvNpsSolicitar = "NpsSolicitar";
    public const string EvNpsCerrada = "NpsCerrada";
}
