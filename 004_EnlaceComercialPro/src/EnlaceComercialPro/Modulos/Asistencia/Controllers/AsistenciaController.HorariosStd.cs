/*
 * Compile-only piece for the hidden-name members the dispatcher Despacho.HorariosStdAsync names: the standard
 * schedules keyed by name and their row type HorarioStd. Neither stands in any piece of the controller
 * and what they read is not in the source, so HorariosStdAsync answers an empty dictionary.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    internal sealed class HorarioStd { }

    internal static Task<Dictionary<string, HorarioStd>> HorariosStdAsync(Microsoft.Data.SqlClient.SqlConnection conexion)
        => Task.FromResult(new Dictionary<string, HorarioStd>());
}
