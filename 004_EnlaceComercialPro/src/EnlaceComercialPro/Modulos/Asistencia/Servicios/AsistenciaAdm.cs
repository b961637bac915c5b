using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Attendance settings RostroSolicitud reads (written from its callers). Compile-only: where the switch
/// of face recognition is kept is not in the source, so it answers false (not active).
/// </summary>
public static class AsistenciaAdm
{
    public static Task<bool> RostroIAActivoAsync(SqlConnection? db) => Task.FromResult(false);

    /// <summary>Giro mínimo de la prueba de movimiento; where a company sets its own is not in the source.</summary>
    public static Task<double> RostroGiroMinimoAsync(SqlConnection? db) => Task.FromResult(RostroServicio.GiroMinimoPorDefecto);
}
