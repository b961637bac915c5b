/*
 * The start of a date's week (Monday), as the employee app's week (SynoBex AsistenciaController.AppEmpleado.cs)
 * calls it, written from that caller: the module's own week rule (AsistenciaController.Lunes).
 */
namespace EnlaceSuite.Shared;

public static class FechasSemana
{
    public static DateTime ObtenerInicioSemana(this DateTime f)
        => EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.Lunes(f);
}
