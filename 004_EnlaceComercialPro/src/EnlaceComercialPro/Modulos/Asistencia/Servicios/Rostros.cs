/*
 * The face record steps of the attendance controller (capture, removal, yearly list), written from
 * their callers and joined to the module's own face code: the quality check and the save through
 * RostroRegistro, the removal through RostrosDatos. The yearly list reads a named statement like its
 * neighbours in RostrosDatos (SqlLoader); its text is not in the repository.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class Rostros
{
    /// <summary>Lo que impide guardar el rostro analizado, o null si sirve.</summary>
    public static string? ErrorRostro(RostroServicio.Analisis a) => RostroRegistro.ErrorCalidad(a);

    public static Task UpsertAsync(SqlConnection db, string raiz, int expedienteId, byte[] imagen, bool png,
        float[]? rasgos, string origen, DateTime consentimiento, string usuario) =>
        RostroRegistro.GuardarAsync(db, raiz, expedienteId, imagen, png,
            rasgos ?? throw new InvalidOperationException("Análisis sin rasgos."), origen, consentimiento, usuario);

    /// <summary>Retira el rostro del expediente; el motivo y el usuario van al registro de la aplicación.</summary>
    public static Task<int> EliminarAsync(IDbConnection db, int expedienteId, string motivo, string usuario) =>
        RostrosDatos.EliminarAsync(db, expedienteId);

    /// <summary>Expedientes con rostro en el periodo: id, nombre, centro, id de centro y baja ("S"/"N").</summary>
    public static async Task<List<(int, string, string?, int?, string)>> EstadoRostrosAsync(IDbConnection db, DateTime desde, DateTime hasta) =>
        (await db.QueryAsync<(int, string, string?, int?, string)>(SqlLoader.Cargar("Asistencia.RostrosEstado"), new { desde, hasta })).ToList();
}
