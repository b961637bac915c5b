/*
 * Readers and writers of the attendance list and its justifications, written from their callers
 * (AsistenciaController.Justificar.cs). The justification document is read from AS_Justificantes (DocRel,
 * DocContentType), stored under the attendance folder as the employee app stores it. The list, the
 * absence record and its justified mark have no SQL in the source: their statements come from the
 * compile-only holder AsistenciaHelperSql.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

internal static class AsistenciaHelper
{
    public static async Task<List<dynamic>> ListarAsync(IDbConnection db) =>
        (await db.QueryAsync(AsistenciaHelperSql.Listar)).ToList();

    public static Task<(string? Ruta, string? Tipo, int PersonalId)> ObtenerJustificanteAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string?, string?, int)>(
            "SELECT DocRel, DocContentType, ExpedienteID FROM AS_Justificantes WHERE JustificanteID=@id AND Activo=1", new { id });

    // The employee app stores documents as "justificantes/<id>.<ext>" under the attendance folder.
    public static string RaizJustificantes(IConfiguration config, string? empresa) =>
        Path.GetFullPath(AsistenciaCalculo.RaizFotos(config, empresa ?? ""));

    public static Task<string?> RutaEpAsync(IDbConnection db, int expedienteId) =>
        db.ExecuteScalarAsync<string?>(AsistenciaHelperSql.RutaEp, new { id = expedienteId });

    public static Task<int> BorrarJustificanteAsync(IDbConnection db, int expedienteId) =>
        db.ExecuteAsync(AsistenciaHelperSql.BorrarJustificante, new { id = expedienteId });

    public static async Task<bool> MarcarJustificadaAsync(IDbConnection db, int expedienteId, string nota) =>
        await db.ExecuteAsync(AsistenciaHelperSql.MarcarJustificada, new { id = expedienteId, nota }) > 0;

    public static Task<bool> TablaExpedienteAsync(IDbConnection db) => AsistenciaHelperSql.Tabla(db);

    public static Task<(int RegistroId, int PersonalId, DateTime Fecha, int? CentroId)> ObtenerAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, int, DateTime, int?)>(AsistenciaHelperSql.Obtener, new { id });

    public static Task<int> DesjustificarAsync(IDbConnection db, int id) =>
        db.ExecuteAsync(AsistenciaHelperSql.Desjustificar, new { id });
}

/// <summary>
/// Compile-only stand-in for the statements of the attendance list and of the absence record: their
/// contents are not in the source. Every statement answers "" and the table check answers false.
/// </summary>
internal static class AsistenciaHelperSql
{
    internal static Task<bool> Tabla(IDbConnection db) => Task.FromResult(false);
    internal static string Listar => "";
    internal static string RutaEp => "";
    internal static string BorrarJustificante => "";
    internal static string MarcarJustificada => "";
    internal static string Obtener => "";
    internal static string Desjustificar => "";
}
