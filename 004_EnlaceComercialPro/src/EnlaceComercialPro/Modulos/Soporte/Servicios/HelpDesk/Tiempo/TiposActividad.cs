/*
 * The activity type TiempoService stores when a time entry names none (written from its caller).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;

public static class TiposActividad
{
    public const string OTRO = "OTRO";
}
