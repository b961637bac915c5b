/*
 * Reads and writes the documents in an employee file through PersonalExpedienteSql: listing, a
 * duplicate check by SHA hash, insert, file lookup and removal. Tuple lookups use
 * QueryFirstOrDefault, so a missing row yields the default tuple instead of an error.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class DocumentosDatos
{
    public static Task<IEnumerable<object>> DeExpedienteAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync<object>(PersonalExpedienteSql.DocumentosDeExpediente, new { id = expedienteId });

    /// <summary>
    /// With no matching hash the result is (0, null), so callers must test whether id is 0 rather
    /// than check for null.
    /// </summary>
    public static Task<(int id, string ruta)> DuplicadoAsync(IDbConnection db, int expedienteId, string sha)
        => db.QueryFirstOrDefaultAsync<(int, string)>(PersonalExpedienteSql.DocumentoDuplicado, new { id = expedienteId, sha });

    /// <summary>
    /// Parameters are renamed to desc, rutaFinal, ct, tam and u, and these names must match the
    /// insert statement's placeholders.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, int expedienteId, string tipo, string? descripcion, string nombreOriginal,
        string ruta, string? contentType, long tamano, string sha, string usuario)
        => db.ExecuteScalarAsync<int>(PersonalExpedienteSql.InsertarDocumento, new
        {
            id = expedienteId,
            tipo,
            desc = descripcion,
            nombreOriginal,
            rutaFinal = ruta,
            ct = contentType,
            tam = tamano,
            sha,
            u = usuario
        });

    public static Task<(string nombre, string ruta, string? contentType, int tamano)> ArchivoAsync(IDbConnection db, int docId)
        => db.QueryFirstOrDefaultAsync<(string nombre, string ruta, string? contentType, int tamano)>(
            PersonalExpedienteSql.ArchivoDocumento, new {  docId  });

    /// <summary>
    /// With no matching row the result is (0, null, null).
    /// </summary>
    public static Task<(int expedienteId, string tipo, string? ruta)> ParaQuitarAsync(IDbConnection db, int docId)
        => db.QueryFirstOrDefaultAsync<(int, string, string?)>(PersonalExpedienteSql.DocumentoParaQuitar, new { docId });

    public static Task<int> QuitarAsync(IDbConnection db, int docId, string usuario)
        => db.ExecuteAsync(PersonalExpedienteSql.QuitarDocumento, new { docId, u = usuario });
}
