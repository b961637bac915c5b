/*
 * SLA calendar contract: compute a due time from a start and a number of minutes, and edit the
 * calendar settings and the date-keyed holidays.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;

public interface ISlaCalendarioService
{
    Task<DateTime> VencimientoAsync(DateTime desde, int minutos);
    Task<CalendarioSla> GetConfigAsync();
    Task GuardarConfigAsync(CalendarioSla cfg);
    Task<IEnumerable<FestivoSla>> ListarFestivosAsync();
    Task AgregarFestivoAsync(DateTime fecha, string nombre);
    Task QuitarFestivoAsync(DateTime fecha);
}
