/*
 * Reads and writes the employer registration record and the four-month report rows through Dapper,
 * each method running one SQL statement on the caller's connection. Existence checks against
 * sys.tables let callers see whether each table is there before reading or writing it. Folio rows
 * can be listed, looked up by Id or folio number, inserted, updated or deleted, with separate
 * insert and update pairs for manual edits, pasted lists and receipts. The pasted-list methods
 * take the caller's transaction so their lookup and writes share it, and the receipt methods store
 * a disk path in Acuse while clearing AcusePdf.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class SisubDatos
{
    /// <summary>
    /// sys.tables yields no row when the table is absent, so the nullable scalar comes back null
    /// and the comparison gives false.
    /// </summary>
    public static async Task<bool> TablaSujetoAsync(IDbConnection db)
    {
        return await db.ExecuteScalarAsync<int?>(@"
            SELECT 1 FROM sys.tables 
            WHERE name = 'SisubSujetoN04'") == 1;
    }

    public static Task<T?> SujetoAsync<T>(IDbConnection db)
        => db.QueryFirstOrDefaultAsync<T>("SELECT TOP 1 * FROM SisubSujetoN04");

    public static Task<string?> RegistroPatronalAsync(IDbConnection db)
        => db.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 RegistroPatronal FROM SisubSujetoN04");

    /// <summary>
    /// Always adds a new row and never updates an existing one; p must expose properties named like
    /// the parameters, and ActualizadoEn takes the database server's clock rather than a value from
    /// the caller.
    /// </summary>
    public static Task<int> GuardarSujetoAsync(
        IDbConnection db, object p)
        => db.ExecuteAsync(
            "INSERT INTO SisubSujetoN04 (RegistroPatronal,RazonSocial,TipoSujeto,Domicilio,Estado,Municipio,ActualizadoEn)" +
            " VALUES (@RegistroPatronal,@RazonSocial,@TipoSujeto,@Domicilio,@Estado,@Municipio,GETDATE())", p);

    // ----- Folios -----

    public static async Task<bool> TablaFoliosAsync(IDbConnection db)
    {
        return await db.ExecuteScalarAsync<int?>(
            "SELECT 1 FROM sys.tables WHERE name = 'SisubImportacionesN04'") == 1;
    }

    /// <summary>
    /// Sorts newest year first and, within one year, the four-month periods in ascending order, so
    /// periods 1, 2, 3 of a later year come before periods 1, 2, 3 of an earlier one.
    /// </summary>
    public static Task<IEnumerable<dynamic>> FoliosAsync(IDbConnection db)
        => db.QueryAsync(
            "SELECT*FROM SisubImportacionesN04 ORDER BY [Anio] DESC,[Cuatrimestre]ASC");

    /// <summary>True si el folio ya está siendo usado por OTRO registro.</summary>
    public static async Task<bool> FolioOcupadoAsync(
        IDbConnection db, string folio, int id)
        => await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM SisubImportacionesN04" +
            " WHERE Folio=@folio AND IsNull(Id,0)<>@id",
            new { folio, id }) > 0;

    /// <summary>
    /// Overwrites every editable column of the row whose Id matches and returns the affected row
    /// count, which is 0 when no row has that Id.
    /// </summary>
    public static Task<int> ActualizarFolioAsync(IDbConnection db, object p)
        => db.ExecuteAsync(
            "UPDATE SisubImportacionesN04 SET Anio=@Anio,[Cuatrimestre]=@Cuatrimestre,Folio=@Folio,Tipo=@Tipo,SinActividad=@SinActividad,Fecha=@Fecha,Estado=@Estado,UsuarioActualizacion=@UsuarioActualizacion WHERE Id=@Id",
            p);
    /// <summary>
    /// Nothing here checks that the folio is unused; FolioOcupadoAsync answers that question
    /// separately. Returns the affected row count, not the new Id.
    /// </summary>
    public static Task<int> InsertarFolioAsync(IDbConnection db, object p)
        => db.ExecuteAsync(
            "INSERT INTO SisubImportacionesN04 (Anio,[Cuatrimestre],Folio,Tipo,SinActividad,Fecha,Estado,UsuarioActualizacion)" +
            " VALUES (@Anio,@Cuatrimestre,@Folio,@Tipo,@SinActividad,@Fecha,@Estado,@UsuarioActualizacion)", p);

    /// <summary>
    /// With no matching Id the tuple comes back as its default, so Folio is null even though it is
    /// typed as non-nullable.
    /// </summary>
    public static Task<(string Folio, string? Acuse)> FolioYAcuseAsync(
        IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<(string, string?)>(
            "SELECT Folio,Acuse FROm SisubImportacionesN04 WHERE Id=@id", new { id });

    /// <summary>
    /// Removes only the database row; a receipt file at the stored Acuse path is not touched by
    /// this method.
    /// </summary>
    public static Task<int> EliminarFolioAsync(IDbConnection db, int id)
        => db.ExecuteAsync("DELETE FROM SisubImportacionesN04 WHERE Id=@id", new { id });

    // ----- Acuse PDF (ruta en disco) -----

    public static Task<int> GuardarAcuseAsync(
        IDbConnection db, int id, string ruta, string usuario)
        => db.ExecuteAsync(
            "UPDATE SisubImportacionesN04 SET Acuse=@full,AcusePdf=NULL,UsuarioActualizacion=@u WHERE Id=@id",
            new { full = ruta, id, u = usuario });

    /// <summary>
    /// Rows whose Acuse is null are left out even when AcusePdf holds data.
    /// </summary>
    public static Task<IEnumerable<string>> FoliosConAcuseAsync(IDbConnection db)
        => db.QueryAsync<string>(
            "SELECT Folio FROM SisubImportacionesN04 WHERE Acuse IS NOT NULL");

    /// <summary>Busca un folio existente por su número.</summary>
    public static Task<(int Id, string Tipo, DateTime Fecha, string? Acuse)> PorFolioAsync(
        IDbConnection db, IDbTransaction tx, string folio)
        => db.QueryFirstOrDefaultAsync<(int, string, DateTime, string?)>(
            "SELECT Id,Tipo,Fecha,Acuse FROM SisubImportacionesN04 WHERE Folio=@folio",
            new { folio }, tx);

    /// <summary>
    /// Runs inside tx together with the folio lookup; the month columns Enero, Febrero and Marzo
    /// always start at 0, whatever sinActividad says.
    /// </summary>
    public static Task<int> InsertarPegadoAsync(IDbConnection db, IDbTransaction tx,
        int anio, int cuat, string folio, string tipo, bool sinActividad,
        DateTime fecha, string estado, string usuario)
        => db.ExecuteAsync(
            "INSERT INTO SisubImportacionesN04(Anio,Cuatrimestre,Folio,Tipo,SinActividad,Fecha,Estado,Enero,Febrero,Marzo,UsuarioActualizacion)" +
            " VALUES(@anio,@cuat,@folio,@tipo,@sin,@fecha,@estado,0,0,0,@u)",
            new
            {
                anio,
                cuat,
                folio,
                tipo,
                sin = sinActividad,
                fecha,
                estado,
                n = sinActividad ? 0 : (int?)null,
                u = usuario
            }, tx);

    /// <summary>
    /// Leaves Folio, SinActividad and the month columns untouched, so only the period, type, date,
    /// status and user change on the matched row.
    /// </summary>
    public static Task<int> ActualizarPegadoAsync(IDbConnection db, IDbTransaction tx,
        int id, int anio, int cuat, string tipo,
        DateTime fecha, string estado, string usuario)
        => db.ExecuteAsync(
            "UPDATE SisubImportacionesN04" +
            " SET Anio=@anio,Cuatrimestre=@cuat,Tipo=@tipo,Fecha=@fecha,Estado=@estado,UsuarioActualizacion=@u WHERE Id=@id",
            new { anio, cuat, tipo, fecha, estado, u = usuario, id }, tx);

    /// <summary>Id y ruta de acuse de un folio existente.</summary>
    public static Task<(int Id, string? Acuse)> IdYAcusePorFolioAsync(
        IDbConnection db, string folio)
        => db.QueryFirstOrDefaultAsync<(int, string?)>(
            "SELECT Id, Acuse FROM SisubImportacionesN04 WHERE Folio = @Folio",
            new { Folio = folio });

    /// <summary>Inserta un cuatrimestre a partir de un acuse; el total de trabajadores
    /// queda en cada mes del cuatrimestre.</summary>
    public static Task<int> InsertarDesdeAcuseAsync(
        IDbConnection db, int anio, int cuatrimestre, string folio, string tipo,
        bool sinActividad, DateTime fecha, int? trabajadores, string usuario)
        => db.ExecuteScalarAsync<int>(@"
INSERT INTO SisubImportacionesN04
(Anio, Cuatrimestre, Folio, Tipo, SinActividad, Fecha, Estado,
 Enero, Febrero, Marzo, UsuarioActualizacion)
VALUES (@Anio, @Cuatrimestre, @Folio, @Tipo, @SinActividad, @Fecha, 'Terminado',
        @trab, @trab, @trab, @u);
SELECT CAST(SCOPE_IDENTITY() AS INT)",
            new { Anio = anio, Cuatrimestre = cuatrimestre, Folio = folio, Tipo = tipo,
                SinActividad = sinActividad, Fecha = fecha,
                con = sinActividad ? 0 : (int?)null, trab = trabajadores, u = usuario });

    /// <summary>
    /// Forces Estado to Terminado and writes trabajadores into all three month columns, so 12 gives
    /// 12, 12, 12 and null gives null in each; Folio and SinActividad keep their stored values.
    /// </summary>
    public static Task<int> ActualizarDesdeAcuseAsync(
        IDbConnection db, int id, int anio, int cuatrimestre, string tipo,
        bool sinActividad, DateTime fecha, int? trabajadores, string usuario)
        => db.ExecuteAsync(@"
UPDATE SisubImportacionesN04
SET Anio = @Anio, Cuatrimestre = @Cuatrimestre, Tipo = @Tipo, Fecha = @Fecha,
    Estado = 'Terminado', Enero = @trab, Febrero = @trab, Marzo = @trab,
    UsuarioActualizacion = @u
WHERE Id = @id",
            new { Anio = anio, Cuatrimestre = cuatrimestre, Tipo = tipo,
                SinActividad = sinActividad, Fecha = fecha,
                trab = trabajadores, u = usuario, id });

    /// <summary>
    /// Stores the path and clears AcusePdf like GuardarAcuseAsync, but UsuarioActualizacion keeps
    /// its previous value.
    /// </summary>
    public static Task<int> GuardarRutaAcuseAsync(
        IDbConnection db, int id, string ruta)
        => db.ExecuteAsync(
            "UPDATE SisubImportacionesN04 SET Acuse = @full, AcusePdf = NULL WHERE Id = @id",
            new { full = ruta, id });
}
