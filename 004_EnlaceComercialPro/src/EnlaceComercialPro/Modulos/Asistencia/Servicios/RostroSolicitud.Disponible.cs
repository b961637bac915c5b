/*
 * Piece of RostroSolicitud moved out of RostroSolicitud.cs, which is still out of the build: whether
 * face enrollment by link can run (used by Despacho.CondicionSqlAsync).
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class RostroSolicitud
{
    /// <summary>Si hay microservicio de rostro configurado y el reconocimiento está activo.
    /// <paramref name="db"/> = conexión ya abierta.</summary>
    public static async Task<bool> DisponibleAsync(SqlConnection? db)
    {
        // The checks run in order and stop at the first false, so no database query runs when the
        // face service is not configured.
        if (!RostroServicio.Configurado) return false;
        if (!await AsistenciaAdm.RostroIAActivoAsync(db)) return false;
        return await PortalLinksService.RostroDisponibleAsync(db);
    }
}
