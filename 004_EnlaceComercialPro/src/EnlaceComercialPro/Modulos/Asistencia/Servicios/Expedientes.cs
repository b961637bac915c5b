/*
 * The employee-file reads the face capture makes, written from their callers over the table the
 * module's own SQL reads files from (ECP_EmpleadoExpediente, through PersonalDatos for the photo).
 */
using System.Data;
using Dapper;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class Expedientes
{
    public static async Task<bool> ExisteAsync(IDbConnection db, int expedienteId) =>
        await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Id = @expedienteId", new { expedienteId }) > 0;

    /// <summary>Ruta de la foto del expediente y su tipo: la JPG si hay, si no la PNG.</summary>
    public static async Task<(string? Ruta, string? Tipo)> FotoRutaAsync(IDbConnection db, int expedienteId)
    {
        var (jpg, png) = await PersonalDatos.FotoJpgPngAsync(db, expedienteId);
        if (!string.IsNullOrWhiteSpace(jpg)) return (jpg, "image/jpeg");
        return string.IsNullOrWhiteSpace(png) ? (null, null) : (png, "image/png");
    }
}
