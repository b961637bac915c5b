/*
 * Mexico's clock for the accounting module's background rounds. Written from its caller
 * (OpinionSatAutoService): the time is the central Mexico zone of the suite's zone list.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class ReporteServicio
{
    public static DateTime HoraMexico() => ZonasHorarias.Ahora("Central Standard Time (Mexico)");
}
