/*
 * Keeps a per-period repository of work-centre documents in S_CentroDocumentos. Rows are never
 * deleted: QuitarAsync sets Activo=0, and every read and duplicate check ignores those rows.
 * Callers can check that the table exists, look for an active file with the same hash, insert a
 * new row and get its id, then fetch a row's path and name to serve it or remove it.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class CentroDocumentosDatos
{
    /// <summary>
    /// True only when the dbo user table exists; the query always returns 0 or 1.
    /// </summary>
    public static async Task<bool> TablaAsync(IDbConnection db)
        => (await db.ExecuteScalarAsync<int?>(@"IF OBJECT_ID('dbo.S_CentroDocumentos','U') IS NOT NULL SELECT 1 ELSE SELECT 0")) == 1;

    /// <summary>
    /// Lists active rows of one period and centre, newest first. Descripcion falls back to
    /// Categoria, and style 120 cut to 16 characters gives "yyyy-mm-dd hh:mi".
    /// </summary>
    public static Task<IEnumerable<dynamic>> DelMesAsync(IDbConnection db, string periodo, int centro) =>
        db.QueryAsync(@"SELECT Id,TipoDoc,ISNULL(Descripcion,Categoria) AS Descripcion,Nombre,SizeBytes,
                               CONVERT(char(16),CreadoEn,120) AS Cuando, CreadoPor
                        FROM S_CentroDocumentos WHERE Periodo=@periodo AND Activo=1 AND CentroRepo=@centro
                        ORDER BY CreadoEn DESC", new { periodo, centro });

    /// <summary>
    /// The extra IS NULL branch lets a null centro match rows whose CentroRepo is null, because a
    /// plain equality with NULL never matches. Returns the first matching Id, or null.
    /// </summary>
    public static Task<int?> DuplicadoAsync(IDbConnection db, string periodo, string sha, int? centro) =>
        db.ExecuteScalarAsync<int?>(@"SELECT TOP 1 Id FROM S_CentroDocumentos WHERE Periodo=@periodo AND Activo=1 AND Sha=@sha
                                        AND (CentroRepo=@cen OR (CentroRepo IS NULL AND @cen IS NULL))", new { periodo, sha, cen = centro });

    /// <summary>
    /// OUTPUT INSERTED.Id returns the new row's id in the same statement. Gusano, AreaOrigen,
    /// Categoria, TipoDoc and Origen are fixed in the SQL, so every row inserted here gets the same
    /// values for them.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, string periodo, int? centro, string tipo, string descripcion, string nombre, string ruta,
        string contentType, long tamano, string sha, string usuario) =>
        db.ExecuteScalarAsync<int>(@"INSERT INTO S_CentroDocumentos(Periodo,CentroRepo,Gusano,AreaOrigen,Categoria,TipoDoc,Descripcion,Nombre,Ruta,ContentType,SizeBytes,Sha,Origen,CreadoPor)
            OUTPUT INSERTED.Id
            VALUES(@periodo,@cen,0,'PERSONAL','ADMIN','PSEC',@desc,@nombre,@ruta,@ct,@tam,@sha,'RRHH_SEMANAL',@u)",
            new { periodo, cen = centro, tipo, desc = descripcion, nombre, ruta, ct = contentType, tam = tamano, sha, u = usuario });

    /// <summary>
    /// Gives a tuple of nulls when the id is unknown or already removed.
    /// </summary>
    public static Task<(string? Ruta, string? Nombre, string? ContentType)> ArchivoAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? Ruta, string? Nombre, string? ContentType)>(
            "SELECT Ruta, Nombre, ContentType FROM S_CentroDocumentos WHERE Id=@id AND Activo=1", new { id });

    /// <summary>
    /// Same lookup as ArchivoAsync, but returns Origen in place of ContentType.
    /// </summary>
    public static Task<(string? Ruta, string? Origen, string? Nombre)> ParaQuitarAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? Ruta, string? Origen, string? Nombre)>(
            "SELECT Ruta, Origen, Nombre FROM S_CentroDocumentos WHERE Id=@id AND Activo=1", new { id });

    /// <summary>
    /// Returns the number of rows affected, 0 for an unknown id. Activo is not checked, so a
    /// repeated call overwrites QuitadoPor and the UTC QuitadoEn.
    /// </summary>
    public static Task<int> QuitarAsync(IDbConnection db, int id, string usuario) =>
        db.ExecuteAsync("UPDATE S_CentroDocumentos SET Activo=0, QuitadoPor=@u, QuitadoEn=SYSUTCDATETIME() WHERE Id=@id",
            new { id, u = usuario });
}
