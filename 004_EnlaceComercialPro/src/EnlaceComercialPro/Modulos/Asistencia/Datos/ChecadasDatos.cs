/*
 * Static Dapper queries over the MaestroAsistenciaChecadas punch table, each taking an already
 * open IDbConnection and running one SQL statement, plus a column check where needed. Tablet and
 * phone inserts return the new ChecadaId through SCOPE_IDENTITY, and that id is what
 * PonerChecoEnAsync, PonerFotoAsync and PonerRostroAsync later use to attach evidence to the row.
 * The review flow lists employee-days with PorRevisarAsync, drills into rows, then writes the
 * decision back into Estado with RevisarAsync. Queries that touch ChecoEn ask ConChecoEnAsync on
 * every call and change their SQL when the column is absent.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Checadas crudas de MaestroAsistenciaChecadas (fuente única de verdad).
/// </summary>
public static partial class ChecadasDatos
{
    /// <summary>
    /// Reports whether all three attendance tables are present, so callers can tell if the module's
    /// schema is in place.
    /// </summary>
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        // The CASE always yields one row, so n is 0 or 1; only an exact count of 3 matching names
        // gives 1.
        var n = await db.ExecuteScalarAsync<int?>(@"SELECT CASE WHEN COUNT(*)=3 THEN 1 ELSE 0 END FROM sys.tables
                                                   WHERE name IN ('MaestroAsistenciaChecadas','MaestroAsistenciaTabletas','MaestroAsistenciaTabletaDispositivos')");
        return n == 1;
    }

    /// <summary>
    /// Reads rows from d up to one day past h, exclusive, so a midnight h covers that whole day;
    /// only rows whose Estado is NULL are returned.
    /// </summary>
    public static async Task<List<Servicios.AsistenciaCalculo.Checada>> RangoAsync(IDbConnection db, DateTime d, DateTime h) =>
        (await db.QueryAsync<Servicios.AsistenciaCalculo.Checada>(@"SELECT ChecadaId AS Id, ExpedienteId, Checada FROM dbo.MaestroAsistenciaChecadas
                                 WHERE Checada >= @d AND Checada < DATEADD(day,1,@h) AND Estado IS NULL", new { d, h }))
            .ToList();

    /// <summary>
    /// Half-open window [v0, v1) for one employee with no Estado filter, so every row in the window
    /// is returned whatever its state.
    /// </summary>
    public static Task<IEnumerable<Servicios.AsistenciaCalculo.Checada>> EnVentanaAsync(IDbConnection db, int expedienteId, DateTime v0, DateTime v1) =>
        db.QueryAsync<Servicios.AsistenciaCalculo.Checada>(@"SELECT ChecadaId AS Id, ExpedienteId, Checada FROM dbo.MaestroAsistenciaChecadas
                                 WHERE ExpedienteId=@id AND Checada >= @v0 AND Checada < @v1", new { id = expedienteId, v0, v1 });

    /// <summary>
    /// Lets a caller see whether a row with this Uid, as stored by InsertarTabletaAsync, already
    /// exists.
    /// </summary>
    public static async Task<bool> ExistePorUidAsync(IDbConnection db, Guid uid)
    {
        var id = await db.ExecuteScalarAsync<long?>("SELECT TOP(1) ChecadaId FROM dbo.MaestroAsistenciaChecadas WHERE Uid=@uid", new { uid });
        // With no row, id is null and the lifted comparison null > 0 is false, so a missing Uid
        // returns false.
        return id > 0;
    }

    /// <summary>
    /// Newest first, every Estado included; the value tuple is filled by column position, so the
    /// SELECT order must match Id, Cuando, Tipo.
    /// </summary>
    public static async Task<List<(long Id, DateTime Cuando, string Tipo)>> UltimasAsync(IDbConnection db, int expedienteId, DateTime d, DateTime h) =>
        (await db.QueryAsync<(long Id, DateTime Cuando, string Tipo)>(@"SELECT ChecadaId, Checada, Estado FROM dbo.MaestroAsistenciaChecadas
                                 WHERE ExpedienteId=@id AND Checada >= @d AND Checada < DATEADD(day,1,@h)
                                 ORDER BY Checada DESC", new { id = expedienteId, d, h }))
            .ToList();

    // ---------- checada desde tableta ----------
    public static Task<long> InsertarTabletaAsync(IDbConnection db, int exp, DateTime cuando, string tipo, int dispositivoId, int? centroId, string? estado, string? motivo,
        bool sinConexion, Guid? uid, string usuario, string? rostroResultado, decimal? rostroScore) => db.ExecuteScalarAsync<long>(
        @"INSERT INTO dbo.MaestroAsistenciaChecadas(ExpedienteId,Checada,Estado,Usuario,Motivo,ChecoEn,CentroId,DispositivoId,SinConexion,Uid,RostroResultado,RostroScore)
                   VALUES(@exp,@cuando,@tipo,@usr,@motivo,'tableta',@centro,@disp,@sin,@uid,@rres,@rsc); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
        new { exp, cuando, tipo, disp = dispositivoId, centro = centroId, estado, motivo, sin = sinConexion, uid, usr = usuario, rres = rostroResultado, rsc = rostroScore });

    // ---------- flujo de revisión ----------
    public static async Task<List<Modelos.RevDia>> PorRevisarAsync(IDbConnection db)
    {
        // When ConChecoEnAsync reports the ChecoEn column, rows with Excepcion=1 are left out of
        // the summary; otherwise no extra filter is added.
        var sinExcepcionEntreSemana = await ConChecoEnAsync(db)
            ? "AND c.Excepcion=0"
            : "";

        // One row per calendar day and employee from midnight 30 days before the server's current
        // date. Pendientes and PorRevisar use the same count. A NULL Estado makes the comparison
        // unknown, so it counts 0. For example, a day with Estados 'entrada', 'REVISADO' and NULL
        // gives 1. Only the fixed filter fragment above is interpolated.
        return (await db.QueryAsync<Modelos.RevDia>($@"SELECT CONVERT(date,c.Checada) AS Dia, c.ExpedienteId,
                                                             e.NombreCompleto AS Nombre,
                                                             SUM(CASE WHEN c.Estado<>'REVISADO' THEN 1 ELSE 0 END) AS Pendientes,
                                                             MIN(c.Checada) AS Desde, MAX(c.Checada) AS Hasta,
                                                             SUM(CASE WHEN c.Estado<>'REVISADO' THEN 1 ELSE 0 END) AS PorRevisar
                                                      FROM dbo.MaestroAsistenciaChecadas c
                                                      JOIN dbo.RhExpedienteEmpleado e ON e.ExpedienteId=c.ExpedienteId
                                                      WHERE c.Checada >= DATEADD(day,-30,CONVERT(date,GETDATE())) {sinExcepcionEntreSemana}
                                                      GROUP BY CONVERT(date,c.Checada), c.ExpedienteId, e.NombreCompleto
                                                      ORDER BY Dia DESC, e.NombreCompleto")).ToList();
    }

    /// <summary>Si la tabla de checadas ya tiene la columna ChecoEn.</summary>
    public static Task<bool> ConChecoEnAsync(IDbConnection db) =>
        Plataforma.Datos.EsquemaDatos.ExisteColumnaAsync(db, "MaestroAsistenciaChecadas", "ChecoEn", null);

    /// <summary>
    /// Fills in the check-in place and location of an existing row after insert.
    /// </summary>
    public static async Task PonerChecoEnAsync(IDbConnection db, long id, string? checoEn, int? lugarId)
    {
        // Nothing to write, so no query runs.
        if (checoEn == null && lugarId == null) return;
        // LugarId is written in the same statement, so the ChecoEn column check is also what
        // guards it.
        if (!await ConChecoEnAsync(db)) return;

        // COALESCE keeps the stored value for any parameter passed as null, so only the supplied
        // fields change; a 130-character checoEn is stored as its first 100 characters.
        await db.ExecuteAsync("UPDATE dbo.MaestroAsistenciaChecadas SET ChecoEn=COALESCE(@checoEn,ChecoEn), LugarId=COALESCE(@lugarId,LugarId) WHERE ChecadaId=@id",
            new { id, checoEn = checoEn != null && checoEn.Length > 100 ? checoEn.Substring(0, 100) : checoEn, lugarId });
    }

    /// <summary>
    /// Returns dynamic rows in time order for one employee from d through the end of day h.
    /// </summary>
    public static async Task<IEnumerable<dynamic>> DetalleEmpleadoAsync(IDbConnection db, int expedienteId, DateTime d, DateTime h)
    {
        var conChecoEn = await ConChecoEnAsync(db);

        // ChecoEn and LugarId are appended to the column list only when the column exists, so
        // callers must not assume those members are present.
        return await db.QueryAsync(@"SELECT ChecadaId, Checada, Estado, Usuario, Motivo, Foto" + (conChecoEn ? ", ChecoEn, LugarId" : "") + @"
                                     FROM dbo.MaestroAsistenciaChecadas
                                     WHERE ExpedienteId=@expedienteId AND Checada >= @d AND Checada < DATEADD(day,1,@h)
                                     ORDER BY Checada", new { expedienteId, d, h });
    }

    /// <summary>
    /// With no matching row the value tuple comes back as its default, Foto null and ExpedienteId
    /// 0.
    /// </summary>
    public static Task<(string? Foto, int ExpedienteId)> FotoAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<(string? Foto, int ExpedienteId)>("SELECT Foto, ExpedienteId FROM dbo.MaestroAsistenciaChecadas WHERE ChecadaId=@id", new { id });

    private const string DetRevisionSql = "SELECT c.ChecadaId AS Id, c.ExpedienteId, c.Checada AS FechaHora, c.Usuario AS Canal, c.Usuario, c.CentroId AS CentroTrabajoId FROM dbo.MaestroAsistenciaChecadas c";

    /// <summary>
    /// Adds an id filter to the shared DetRevisionSql query and returns null when no row matches.
    /// </summary>
    public static Task<Modelos.RevRow?> ParaRevisarAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<Modelos.RevRow>(DetRevisionSql + " WHERE c.ChecadaId=@id", new { id });

    /// <summary>
    /// Dapper expands the ids array into one parameter per element for the IN list.
    /// </summary>
    public static async Task<List<Modelos.RevRow>> EnRevisionAsync(IDbConnection db, long[] ids) =>
        (await db.QueryAsync<Modelos.RevRow>(DetRevisionSql + " WHERE ChecadaId IN @ids", new { ids })).ToList();

    /// <summary>
    /// Estado is where the insert methods store the punch type, so this decision overwrites it, and
    /// Usuario and Motivo are replaced too, with a null nota clearing Motivo. PorRevisarAsync stops
    /// counting the row only for 'REVISADO'; 'RECHAZADO' still counts as pending. Returns 0 when
    /// the id does not exist.
    /// </summary>
    public static Task<int> RevisarAsync(IDbConnection db, long id, bool aceptar, string usuario, string? nota) =>
        db.ExecuteAsync("UPDATE dbo.MaestroAsistenciaChecadas SET Estado=@estado, Usuario=@u, Motivo=@nota WHERE ChecadaId=@id",
            new { id, estado = aceptar ? "REVISADO" : "RECHAZADO", u = usuario, nota });

    // ---------- foto como evidencia ----------
    public static Task PonerFotoAsync(IDbConnection db, long id, string rel) =>
        db.ExecuteAsync("UPDATE dbo.MaestroAsistenciaChecadas SET Foto=@rel WHERE ChecadaId=@id", new { rel, id });

    /// <summary>
    /// Counts today's rows, by the server's date, that have Excepcion=1, a recorded face result,
    /// and an employee whose Reconocimiento is 'r'.
    /// </summary>
    public static Task<int> AlertasRostroHoyAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dbo.MaestroAsistenciaChecadas c JOIN dbo.RhExpedienteEmpleado e ON e.ExpedienteId=c.ExpedienteId WHERE " +
            "c.Excepcion=1 AND CONVERT(date,c.Checada)=CONVERT(date,GETDATE()) AND ISNULL(e.Reconocimiento,'')='r' AND c.RostroResultado IS NOT NULL");

    /// <summary>
    /// The ten most recent rows with a photo for one employee, newest first.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ConFotoRecientesAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync(@"SELECT TOP(10) ChecadaId, Checada, Foto FROM dbo.MaestroAsistenciaChecadas
                           WHERE ExpedienteId=@expedienteId AND Foto IS NOT NULL ORDER BY Checada DESC", new { expedienteId });

    /// <summary>
    /// Matches on both id and employee, so a photo is returned only when the row belongs to that
    /// employee; otherwise the result is null.
    /// </summary>
    public static Task<string?> FotoDeEmpleadoAsync(IDbConnection db, long id, int expedienteId)
        => db.ExecuteScalarAsync<string?>("SELECT Foto FROM dbo.MaestroAsistenciaChecadas WHERE ChecadaId=@id AND ExpedienteId=@expedienteId", new { id, expedienteId });

    public static async Task<List<Servicios.AsistenciaCalculo.Checada>> DeEmpleadosAsync(IDbConnection db, List<int> ids, DateTime ini, DateTime h) =>
        (await db.QueryAsync<Servicios.AsistenciaCalculo.Checada>(@"SELECT ChecadaId AS Id, ExpedienteId, Checada FROM dbo.MaestroAsistenciaChecadas
                                 WHERE Checada >= @lunes AND Checada < DATEADD(day,1,@h) AND ExpedienteId IN @ids AND Estado IS NULL",
            new { ids, lunes = ini, h }))
            .ToList();

    /// <summary>
    /// MIN over an empty table yields NULL, so this returns null when there are no punches.
    /// </summary>
    public static Task<DateTime?> PrimeraAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<DateTime?>("SELECT MIN(Checada) FROM dbo.MaestroAsistenciaChecadas");

    /// <summary>Para el calendario: una fila por checada del periodo, sin filtrar por tipo;
    /// opcionalmente solo las de un centro.</summary>
    public static async Task<IEnumerable<(long Id, int Exped, DateTime Cuando, string Tipo, string? Foto,
                                    string? ChecoEn, string? Comentarios, string Canal, int? Centro)>>
        EnRevisionPeriodoAsync(IDbConnection db, DateTime ini, DateTime fin1, int? centro)
    {
        var conChecoEn = await ConChecoEnAsync(db);
        // A typed NULL stands in for the missing column so the selected columns keep the same
        // count and order.
        var checoEn = conChecoEn ? "c.ChecoEn" : "CAST(NULL AS nvarchar(100)) AS ChecoEn";

        // Columns map to the tuple by position. The end bound fin1 is exclusive, a null centro
        // matches every CentroId, and ordering by ChecadaId after Checada keeps rows with equal
        // times in a fixed order.
        return await db.QueryAsync<(long Id, int Exped, DateTime Cuando, string Tipo, string? Foto, string? ChecoEn, string? Comentarios, string Canal, int? Centro)>($@"
            SELECT c.ChecadaId AS Id, c.ExpedienteId AS Exped, c.Checada AS Cuando, c.Estado AS Tipo, c.Foto, {checoEn}, c.Motivo AS Comentarios, c.Usuario AS Canal, c.CentroId
            FROM dbo.MaestroAsistenciaChecadas c
            WHERE c.Checada >= @ini AND c.Checada < @fin1 AND (@c IS NULL OR c.CentroId=@c)
            ORDER BY c.Checada, c.ChecadaId", new { ini, fin1, c = centro });
    }

    /// <summary>Última entrada del empleado en una ventana de minutos antes de 'ahora'.</summary>
    public static Task<DateTime?> EntradaPreviaAsync(IDbConnection db, int expedienteId, DateTime ahora) => db.ExecuteScalarAsync<DateTime?>(
        @"SELECT MAX(Checada) FROM dbo.MaestroAsistenciaChecadas
                   WHERE ExpedienteId=@exp AND Checada < @ahora AND Checada >= DATEADD(minute,-90,@ahora) AND Estado='entrada'",
        new { exp = expedienteId, ahora });

    // ---------- checada desde celular / manual ----------
    public static Task<long> InsertarCelularAsync(IDbConnection db, int exp, DateTime ahora, string tipo, string canal, int? centroId, string? estado, string? motivo,
        string usuario, decimal? lat, decimal? lng, int? precision, int? distancia) => db.ExecuteScalarAsync<long>(
        @"INSERT INTO dbo.MaestroAsistenciaChecadas(ExpedienteId,Checada,Estado,Usuario,Motivo,ChecoEn,CentroId,Latitud,Longitud,PrecisionMetros,DistanciaMetros)
                   VALUES(@exp,@ahora,@tipo,@usr,@motivo,@canal,@centro,@lat,@lng,@prec,@dist); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
        new { exp, ahora, tipo, canal, centro = centroId, estado, motivo, usr = usuario, lat, lng, prec = precision, dist = distancia });

    /// <summary>
    /// Only rows with a latitude are returned; the Canal element is read from the Usuario column.
    /// </summary>
    public static Task<IEnumerable<(decimal Lat, decimal Lng, int? Prec, string Canal, DateTime Cuando)>> UbicacionesCentroAsync(IDbConnection db, int centro, DateTime desde)
        => db.QueryAsync<(decimal Lat, decimal Lng, int? Prec, string Canal, DateTime Cuando)>(
            @"SELECT Latitud, Longitud, PrecisionMetros, Usuario, Checada FROM dbo.MaestroAsistenciaChecadas WHERE CentroId=@centro AND Checada>=@desde AND Latitud IS NOT NULL",
            new { centro, desde });

    /// <summary>
    /// Both face fields are overwritten together; passing nulls clears them.
    /// </summary>
    public static Task PonerRostroAsync(IDbConnection db, long id, string? resultado, decimal? score) => db.ExecuteAsync(
        "UPDATE dbo.MaestroAsistenciaChecadas SET RostroResultado=@r, RostroScore=@s WHERE ChecadaId=@id",
        new { r = resultado, s = score, id });

    /// <summary>Checada capturada a mano, opcionalmente dentro de una transacción.</summary>
    public static Task InsertarManualAsync(IDbConnection db, int exp, DateTime cuando, string tipo, int? centroId, string? estado, string? motivo,
        string usuario, IDbTransaction? tx = null) =>
        db.ExecuteAsync(
            @"INSERT INTO dbo.MaestroAsistenciaChecadas(ExpedienteId,Checada,Estado,Usuario,Motivo,ChecoEn,CentroId)
              VALUES(@exp,@cuando,@tipo,@u,@motivo,'observaciones',@centro)",
            new { exp, cuando, tipo, centro = centroId, estado, motivo, u = usuario }, tx);

    /// <summary>Tipos de checada ya registrados para el empleado dentro del rango [desde, hasta),
    /// leídos en la transacción indicada.</summary>
    public static async Task<HashSet<string>> TiposEnRangoAsync(IDbConnection db, int expedienteId, DateTime desde, DateTime hasta, IDbTransaction tx)
    {
        // Runs in tx so the read sees rows that the same transaction inserted, such as through
        // InsertarManualAsync; the range is half-open [desde, hasta).
        var filas = await db.QueryAsync<string>(
            "SELECT Estado FROM dbo.MaestroAsistenciaChecadas WHERE ExpedienteId = @id AND Checada >= @desde AND Checada < @hasta AND Estado IS NOT NULL",
            new { id = expedienteId, desde, hasta }, tx);
        // Comparison ignores case, so 'Entrada' and 'entrada' count as one type and repeated types
        // collapse into a single entry.
        return filas.ToHashSet(StringComparer.OrdinalIgnoreCase);
    }
}
