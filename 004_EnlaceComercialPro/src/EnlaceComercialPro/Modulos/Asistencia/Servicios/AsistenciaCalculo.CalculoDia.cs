using System.Data;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    /// <summary>The catalogue of active shifts, read once for a whole calculation.</summary>
    public static Task<List<Turno>> CargarTurnosAsync(IDbConnection db) => TurnosDatos.ActivosAsync(db);

    /// <summary>The day's state with the company's overtime minimum and block.</summary>
    public static Dia CalcularDia(DateTime fecha, Turno t, IEnumerable<Checada> checadas, DateTime ahora,
        string justificante, string festivo, int heMinimo, int heBloque) =>
        Calcular(fecha, t, checadas, ahora, justificante, festivo, heMinimo, heBloque);

    /// <summary>The window in which the day's punches are read.</summary>
    public static (DateTime Inicio, DateTime Fin) VentanaChecadas(DateTime fecha, Turno t) => Ventana(fecha, t);
}
