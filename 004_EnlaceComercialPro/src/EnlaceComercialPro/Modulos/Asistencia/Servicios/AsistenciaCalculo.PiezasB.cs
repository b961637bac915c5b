using System.Data;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    /// <summary>The catalogue of active shifts, read once for a whole calculation.</summary>
    public static Task<List<Turno>> CargarTurnosAsync(IDbConnection db) => TurnosDatos.ActivosAsync(db);
}
