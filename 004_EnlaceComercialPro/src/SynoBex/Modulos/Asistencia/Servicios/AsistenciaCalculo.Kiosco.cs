/*
 * The two rules of AsistenciaCalculo the kiosk calls, written from their caller and joined to the
 * module's rules: the automatic punch type (the cycle restarts at ENTRADA once half the rest after
 * the last shift has passed, TipoAutomatico; otherwise the type that follows the last one,
 * TipoSiguiente) and the text shown after a punch (TextoChecada).
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    public static string CalcularTipo(string? ultimo, DateTime? ultimaHora, DateTime cuando, Turno? turno)
    {
        if (ultimaHora == null || string.IsNullOrEmpty(ultimo)) return "ENTRADA";
        return TipoAutomatico.Siguiente("", ultimaHora, cuando, turno) == "E" ? "ENTRADA" : TipoSiguiente(ultimo);
    }

    public static string DetalleChecada(string tipo, DateTime cuando, Turno? turno, DateTime? entrada) =>
        TextoChecada(tipo, cuando, turno!, entrada);
}
