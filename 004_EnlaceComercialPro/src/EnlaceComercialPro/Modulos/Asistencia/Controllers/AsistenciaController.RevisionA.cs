/*
 * Members of the attendance controller that the swap resolution and the day review (Supervision) call and
 * that stand in none of its parts, written from their callers: the note cleaned to a motive's length
 * (500, as the other swap actions do) and whether the day context lets the user change a centre's
 * days (the user manages that centre).
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private static string? Limpio(string? s) => Limpio(s, 500);

    private sealed partial class ContextoGestion
    {
        public bool EsEditable(int? centroId) => Gestiona(centroId);
    }
}
