/*
 * Static query helpers that read employee files, work centres, departments, shift assignments,
 * photo paths, PIN hashes and anniversaries through Dapper on a connection the caller supplies.
 * Each method runs one query, or a check followed by a query, and returns a scalar, a value tuple,
 * a model object, a list, a dictionary or a set. Methods that take an IDbTransaction must get the
 * transaction opened on that same connection, so their reads run inside it. The only shared state
 * is the SqlFoto column prefix.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using System.Data;


namespace SynoBex.Modulos.Asistencia.Datos
{
    /// <summary>
    /// Holds no connection of its own; Dapper opens a closed connection for the call and closes it
    /// again, and an open one is left as the caller had it.
    /// </summary>
    public static class PersonalDatos
    {
        /// <summary>
        /// Shared SELECT prefix that callers extend with a WHERE clause; the trailing space keeps
        /// the appended text from running into the join. The LEFT JOIN keeps employees with no work
        /// centre, giving a null Centro.
        /// </summary>
        private const string SqlFoto = @"
                    SELECT e.Id, e.RutaFotoJpg, e.RutaFotoPng, c.Nombre AS Centro
                    FROM ECP_EmpleadoExpediente e LEFT JOIN ECP_CentroTrabajo c ON c.Id = e.CentroTrabajoId ";

        public const string PrefijoActaFaltas = "Acta administrativa por faltas";

        /// <summary>
        /// ExecuteScalarAsync yields null both when no file has this Id and when the file has no
        /// centre, so callers cannot tell the two cases apart from this result.
        /// </summary>
        public static Task<int?> CentroDeAsync(IDbConnection db, int expedienteId) =>
            db.ExecuteScalarAsync<int?>(@"SELECT CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId", new { expedienteId });

        public static Task<(int Id, string Nombre, int? TurnoId, string Token)> EmpleadoAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(int, string, int?, string)>(@"SELECT Id, NombreCompleto, TurnoId, DatosPersonalesCompletos FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id });

        /// <summary>
        /// Dapper fills value tuples by column position, not by name, so the SELECT order must
        /// match the tuple order. When no row matches, the result is the default tuple, with both
        /// fields null.
        /// </summary>
        public static Task<(int? TurnoId, int? CentroId)> TurnoYCentroAsync(IDbConnection db, int expedienteId) =>
            db.QueryFirstOrDefaultAsync<(int?, int?)>(@"SELECT TurnoId, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId", new { expedienteId });

        /// <summary>
        /// Looks the employee up by the DatosPersonalesCompletos column rather than by Id; a miss
        /// returns the default tuple with Id 0.
        /// </summary>
        public static Task<(int Id, int? TurnoId, int? CentroId)> IdTurnoYCentroAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(int, int?, int?)>(@"SELECT Id, TurnoId, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE DatosPersonalesCompletos=@id", new { id });

        public static async Task<List<(int Id, string Nombre)>> CentrosActivosAsync(IDbConnection db)
        {
            return (await db.QueryAsync<(int, string)>(
                @"SELECT Id, Nombre FROM ECP_CentroTrabajo WHERE Activo=1 ORDER BY Nombre")).ToList();
        }

        /// <summary>
        /// True only for an active centre; an inactive or unknown Id gives a count of 0 and so
        /// false.
        /// </summary>
        public static async Task<bool> CentroExisteAsync(IDbConnection db, int id)
        {
            return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_CentroTrabajo WHERE Id=@c AND Activo=1", new { c = id }) > 0;
        }

        /// <summary>
        /// The three checador lookups differ only in their key: badge token, PIN hash or Id. All
        /// map a null Estatus to 'ACTIVO', so a file with no status passes as active. They return
        /// null when no row matches.
        /// </summary>
        public static Task<EmpleadoChecador?> ChecadorPorGafeteAsync(IDbConnection db, string token) =>
            db.QueryFirstOrDefaultAsync<EmpleadoChecador>(
                "SELECT Id, ISNULL(Estatus,'ACTIVO') AS Estatus, CentroTrabajoId, TurnoId FROM ECP_EmpleadoExpediente WHERE DatosPersonalesCompletos=@token", new { token });

        public static Task<EmpleadoChecador?> ChecadorPorPinHashAsync(IDbConnection db, string h) =>
            db.QueryFirstOrDefaultAsync<EmpleadoChecador>(
                "SELECT Id, ISNULL(Estatus,'ACTIVO') AS Estatus, CentroTrabajoId, TurnoId FROM ECP_EmpleadoExpediente WHERE PinHash=@h", new { h });

        public static Task<EmpleadoChecador?> ChecadorPorIdAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<EmpleadoChecador>(
                "SELECT Id, ISNULL(Estatus,'ACTIVO') AS Estatus, CentroTrabajoId, TurnoId FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id });

        public static async Task<List<EmpDia>> DelDiaAsync(IDbConnection db, DateTime f)
        {
            // Asks the server whether the current database has a fixed name; the answer picks
            // which query text runs.
            var esPg = await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN DB_NAME()='ecp_pruebas' THEN 1 ELSE 0 END");
            var sql = esPg == 1 ? "" : "";
            return (await db.QueryAsync<EmpDia>(sql,
                new { f })).ToList();
        }

        public static Task<(int Id, int? CentroId)> IdYCentroAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(int, int?)>(
                @"SELECT Id, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE DatosPersonalesCompletos=@id", new { id });

        public static Task<(string? RutaFoto, string? Credencial)> FotoExpedienteAsync(IDbConnection db, int expedienteId) =>
            db.QueryFirstOrDefaultAsync<(string?, string?)>(
                @"SELECT RutaFoto, RutaCredencial FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId", new { expedienteId });

        /// <summary>
        /// The non-generic QueryAsync returns dynamic rows with one member per selected column, so
        /// renaming a column changes the member that callers read.
        /// </summary>
        public static Task<IEnumerable<object>> CentrosActivosParaListaAsync(IDbConnection db) =>
            db.QueryAsync(@"SELECT Id, Codigo, Nombre, Descripcion, TiempoDescansoMin, PermitirTransporte,
                       ItemsTransporte, PreciosTransporte, SueldoDiario, ToleranciaMin, Modalidad, TrataDescanso
                FROM ECP_CentroTrabajo WHERE Activo=1 ORDER BY Nombre");

        public static Task<int> ActivosConTurnoDeOtroCentroAsync(IDbConnection db, int turnoId, int centroId) =>
            db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(*) FROM ECP_EmpleadoExpediente e
                    WHERE e.Estatus = 'ACTIVO' AND e.TurnoId = @id
                      AND EXISTS (SELECT 1 FROM ECP_Turno t WHERE t.Id = e.TurnoId AND t.CentroTrabajoId = @c)",
                new { id = turnoId, c = centroId });

        public static async Task<bool> ExisteAsync(IDbConnection db, int expedienteId)
        {
            return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId", new { expedienteId }) > 0;
        }

        public static async Task<List<(int Id, int? CentroId, string NombreCompleto, int? TurnoId)>> ActivosConCentroYTurnoAsync(IDbConnection db)
        {
            return (await db.QueryAsync<(int, int?, string, int?)>(
                "SELECT Id, CentroTrabajoId AS CentroId, NombreCompleto, TurnoId FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO'")).ToList();
        }

        /// <summary>
        /// Runs on the caller's transaction so it sees shift assignments that the same transaction
        /// has not yet committed.
        /// </summary>
        public static async Task<List<(int Id, int? CentroId, int? TurnoId, DateTime? VigDesde, DateTime? VigHasta)>> ActivosSinTurnoAsync(IDbConnection db, IDbTransaction? tx)
        {
            return (await db.QueryAsync<(int, int?, int?, DateTime?, DateTime?)>(@"SELECT Id, CentroTrabajoId AS CentroId, TurnoId, VigDesde, VigHasta FROM ECP_EmpleadoExpediente
                  WHERE Estatus='ACTIVO' AND TurnoId IS NULL",
                transaction: tx)).ToList();
        }

        /// <summary>
        /// DISTINCT returns each centre once; employees with no centre add a single null entry.
        /// </summary>
        public static async Task<List<int?>> CentrosDeActivosSinTurnoAsync(IDbConnection db)
        {
            return (await db.QueryAsync<int?>(
                "SELECT DISTINCT CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND TurnoId IS NULL")).ToList();
        }

        /// <summary>
        /// UPPER on both sides makes the name match case-insensitive. There is no ORDER BY, so if
        /// several active centres share a name, any one of them may come back. A miss gives the
        /// default tuple (0, null).
        /// </summary>
        public static Task<(int Id, string Nombre)> CentroActivoPorNombreAsync(IDbConnection db, string nombre, IDbTransaction? tx = null) =>
            db.QueryFirstOrDefaultAsync<(int, string)>(
                @"SELECT Id, Nombre FROM ECP_CentroTrabajo WHERE Activo=1 AND UPPER(Nombre)=UPPER(@n)", new { n = nombre }, tx);

        public static async Task<bool> CentroConNombreExisteAsync(IDbConnection db, string nombre, IDbTransaction tx)
        {
            return await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(*) FROM ECP_CentroTrabajo WHERE UPPER(Nombre)=UPPER(@n) AND Activo=1",
                new { n = nombre }, tx) > 0;
        }

        /// <summary>
        /// Returns true when the scalar query yields a positive count; the count runs inside the
        /// caller's transaction.
        /// </summary>
        public static async Task<bool> TienePeriodoCentroAbiertoAsync(IDbConnection db, int expedienteId, IDbTransaction tx)
        {
            return await db.ExecuteScalarAsync<int>("", new { id = expedienteId }, tx) > 0;
        }

        public static async Task<List<EmpPerm>> ParaPermutaAsync(IDbConnection db, int[] ids)
        {
            return (await db.QueryAsync<EmpPerm>("", new { ids })).ToList();
        }

        /// <summary>
        /// Checks only the JPG path; a file with just a PNG path still returns false.
        /// </summary>
        public static async Task<bool> TieneFotoJpgPngAsync(IDbConnection db, int expedienteId)
        {
            return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId AND RutaFotoJpg IS NOT NULL", new { expedienteId }) > 0;
        }

        public static Task<(string? RutaJpg, string? RutaPng)> FotoJpgPngAsync(IDbConnection db, int expedienteId) =>
            db.QueryFirstOrDefaultAsync<(string?, string?)>(
                @"SELECT RutaFotoJpg, RutaFotoPng FROM ECP_EmpleadoExpediente WHERE Id=@expedienteId", new { expedienteId });

        /// <summary>
        /// Appends its own filter to the shared SqlFoto prefix.
        /// </summary>
        public static Task<(int Id, string? RutaFotoJpg, string? RutaFotoPng, string? Centro)> ParaAppAsync(IDbConnection db, int expedienteId) =>
            db.QueryFirstOrDefaultAsync<(int, string?, string?, string?)>(
                SqlFoto + @"WHERE e.Id=@expedienteId", new { expedienteId });

        /// <summary>
        /// Selects centre periods that overlap the range from ini to fin: a period must start on or
        /// before fin and either be open, with a null VigHasta, or end on or after ini. For
        /// example, an open period that started before ini is included, and one that closed the day
        /// before ini is not.
        /// </summary>
        public static async Task<List<(int Id, int CentroTrabajoId, DateTime VigDesde, DateTime? VigHasta, string? MotivoCierre)>> PeriodosCentroAsync(IDbConnection db, DateTime ini, DateTime fin)
        {
            return (await db.QueryAsync<(int, int, DateTime, DateTime?, string?)>(
                "SELECT Id, CentroTrabajoId, VigDesde, VigHasta, MotivoCierre FROM ECP_EmpleadoPeriodoCentro WHERE VigDesde <= @dom AND (VigHasta IS NULL OR VigHasta >= @lunes)", new { lunes = ini, dom = fin })).ToList();
        }

        public static async Task<List<EmpCierre>> ParaCierreAsync(IDbConnection db, List<int> ids)
        {
            return (await db.QueryAsync<EmpCierre>("", new { ids })).ToList();
        }

        /// <summary>
        /// ToDictionary throws if the query returns the same Id twice, so each employee must appear
        /// once in the result.
        /// </summary>
        public static async Task<Dictionary<int, int?>> CentrosDeAsync(IDbConnection db, List<int> ids)
        {
            var rows = await db.QueryAsync<(int, int?)>("", new { ids });
            return rows.ToDictionary(x => x.Item1, x => x.Item2);
        }

        /// <summary>
        /// A null expedienteId turns the second condition true for every row and lists all
        /// employees with a shift tag; a value narrows the list to that one file.
        /// </summary>
        public static async Task<List<EmpTurnoRow>> ConTurnoAsync(IDbConnection db, int? expedienteId)
        {
            return (await db.QueryAsync<EmpTurnoRow>(
                "SELECT Id AS ExpedienteId, CentroTrabajoId, TurnoCodigoTag AS TurnoTag FROM ECP_EmpleadoExpediente WHERE TurnoCodigoTag IS NOT NULL AND (@expedienteId IS NULL OR Id = @expedienteId)", new { expedienteId })).ToList();
        }

        public static async Task<List<(int, string, int?, int?, DateTime?)>> ParaAsignarTurnoAsync(IDbConnection db, List<int> ids)
        {
            return (await db.QueryAsync<(int, string, int?, int?, DateTime?)>("", new { ids })).ToList();
        }

        public static Task<(int, int?, int?, string, DateTime?)> DescansoAsync(IDbConnection db, int expedienteId) =>
            db.QueryFirstOrDefaultAsync<(int, int?, int?, string, DateTime?)>("", new { expedienteId });

        /// <summary>
        /// Runs the same query as CentroExisteAsync.
        /// </summary>
        public static async Task<bool> CentroActivoExisteAsync(IDbConnection db, int centroId)
        {
            return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_CentroTrabajo WHERE Id=@c AND Activo=1", new { c = centroId }) > 0;
        }

        public static async Task<Dictionary<int, string>> NombresCentrosActivosAsync(IDbConnection db)
        {
            var rows = await db.QueryAsync<(int Id, string Nombre)>("SELECT Id, Nombre FROM ECP_CentroTrabajo WHERE Activo=1");
            // Keyed by centre Id; inactive centres are left out, so a lookup for one of them
            // misses.
            return rows.ToDictionary(x => x.Id, x => x.Nombre);
        }

        /// <summary>
        /// Ignores Activo, so inactive centres still return their name; an unknown Id gives null.
        /// </summary>
        public static Task<string?> NombreCentroAsync(IDbConnection db, int centroId) =>
            db.ExecuteScalarAsync<string>(
                @"SELECT Nombre FROM ECP_CentroTrabajo WHERE Id=@c", new { c = centroId });

        /// <summary>
        /// Departments flagged EsSistema are left out, and DepartamentoId is returned under the
        /// name Id. DeCentroAsync below runs the same query but can join a transaction.
        /// </summary>
        public static async Task<List<EmpDepto>> DeCentroConCodigoAsync(IDbConnection db, int centroId)
        {
            return (await db.QueryAsync<EmpDepto>(
                @"SELECT DepartamentoId AS Id, Nombre FROM ECP_DepartamentoTrabajo WHERE CentroTrabajoId=@c AND Activo=1 AND EsSistema=0 ORDER BY Nombre", new { c = centroId })).ToList();
        }

        public static async Task<List<EmpDepto>> DeCentroAsync(IDbConnection db, int centroId, IDbTransaction? tx = null)
        {
            return (await db.QueryAsync<EmpDepto>(
                @"SELECT DepartamentoId AS Id, Nombre FROM ECP_DepartamentoTrabajo WHERE CentroTrabajoId=@c AND Activo=1 AND EsSistema=0 ORDER BY Nombre", new { c = centroId }, tx)).ToList();
        }

        public static async Task<List<PlantillaRow>> PlantillaTurnosAsync(IDbConnection db, int? centroId)
        {
            return (await db.QueryAsync<PlantillaRow>("", new { centro = centroId })).ToList();
        }

        /// <summary>
        /// Full export: every file, any status, with e.* plus joined names. The LEFT JOINs keep
        /// files that lack a centre, shift, department or position, leaving those name columns
        /// null.
        /// </summary>
        public static async Task<List<EmpXl>> ParaExcelAsync(IDbConnection db)
        {
            return (await db.QueryAsync<EmpXl>(
                "SELECT e.*, c.Nombre AS CentroNombre, t.Codigo AS TurnoCodigo, t.Nombre AS TurnoNombre, t.Color AS TurnoColor, t.HorarioTexto AS TurnoHorario, d.Nombre AS DepartamentoNombre, d.Codigo AS DepartamentoCodigo, p.Nombre AS PuestoNombre FROM ECP_EmpleadoExpediente e LEFT JOIN ECP_CentroTrabajo c ON c.Id=e.CentroTrabajoId LEFT JOIN ECP_Turno t ON t.Id=e.TurnoId LEFT JOIN ECP_DepartamentoTrabajo d ON d.Id=e.DepartamentoId LEFT JOIN ECP_Puesto p ON p.Id=e.PuestoId ORDER BY e.Id") ).ToList();
        }

        public static async Task<Dictionary<int, EmpXl>> ActivosParaExcelAsync(IDbConnection db, List<int> ids)
        {
            var rows = await db.QueryAsync<EmpXl>(
                "SELECT Id, NombreCompleto, Nombre, ApellidoPaterno, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND Id = ANY(@ids)", new { ids });
            // Keyed by Id, so each requested active employee is found directly; ids that are
            // inactive or unknown are simply missing from the dictionary.
            return rows.ToDictionary(x => x.Id);
        }

        /// <summary>
        /// Returns the subset of ids that are active and belong to one of the given centres, as a
        /// set for quick membership tests.
        /// </summary>
        public static async Task<HashSet<int>> DeCentrosAsync(IDbConnection db, List<int> ids, IEnumerable<int> centros)
        {
            var rows = await db.QueryAsync<int>(
                "SELECT Id FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND Id = ANY(@ids) AND CentroTrabajoId = ANY(@alc)", new { ids, alc = centros });
            return rows.ToHashSet();
        }

        public static async Task<List<(int Id, int? CentroId, int? TurnoId, string NombreCompleto)>> ParaAjusteAsync(IDbConnection db, List<int> ids)
        {
            return (await db.QueryAsync<(int, int?, int?, string)>(
                @"SELECT Id, CentroTrabajoId AS CentroId, TurnoId, NombreCompleto FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND Id = ANY(@ids)", new { ids })).ToList();
        }

        public static Task<(int, string?, string? Codigo, string? Tel)> ParaWhatsAppAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(int, string?, string?, string?)>(@"SELECT * FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id });

        /// <summary>
        /// LTRIM and RTRIM make a whitespace-only mobile number count as missing.
        /// </summary>
        public static Task<int> ActivosSinCelularAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND (Celular IS NULL OR LTRIM(RTRIM(Celular))='')");

        /// <summary>
        /// A centre counts only when it lacks at least one coordinate and also has no public IP, so
        /// either form of location keeps it out of the count.
        /// </summary>
        public static Task<int> CentrosSinUbicacionAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM ECP_CentroTrabajo WHERE Activo=1 AND (Latitud IS NULL OR Longitud IS NULL) AND IpPublica IS NULL");

        public static Task<int> ActivosAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO'");

        public static Task<int> ActivosConPinAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND PinHash IS NOT NULL");

        public static async Task<List<(int Id, string Nombre, string? Codigo, string? Tel)>> ParaPinAsync(IDbConnection db, List<int> ids, bool soloSinPin, IDbTransaction tx)
        {
            return (await db.QueryAsync<(int, string, string? Codigo, string? Tel)>(@"SELECT Id, NombreCompleto AS Nombre, Codigo, Celular AS Tel
                  FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND (@todos = 1 OR Id = ANY(@ids)) AND (@solo = 0 OR PinHash IS NULL)",
                new
                {
                    todos = ids != null && ids.Count != 0 ? 0 : 1,
                    ids = ids == null || ids.Count <= 0 ? new List<int> { 0 } : ids,
                    solo = soloSinPin ? 1 : 0
                }, tx)).ToList();
        }

        public static async Task<HashSet<string>> PinesDeOtrosAsync(IDbConnection db, IEnumerable<int> excluir, IDbTransaction tx)
        {
            // Dapper expands IN @ids into one parameter per value; DefaultIfEmpty(0) keeps that
            // list from being empty when nothing is excluded.
            var excl = excluir.DefaultIfEmpty(0);
            var r = await db.QueryAsync<string>("SELECT PinHash FROM ECP_EmpleadoExpediente WHERE PinHash IS NOT NULL AND Id NOT IN @ids", new { ids = excl }, tx);
            // The set holds every stored PIN hash outside the excluded files, so a new hash can be
            // checked for clashes in one lookup.
            return new HashSet<string>(r);
        }

        /// <summary>
        /// Lists hire anniversaries whose date in d0's year falls between d0 and d1. DATEADD moves
        /// the hire date into d0's year, and DATEDIFF counts year boundaries, so Anios is YEAR(d0)
        /// minus the hire year. Someone hired nine calendar years before d0's year gets Anios 9.
        /// Hires in d0's own year are left out. Ingreso is formatted with style 23 as yyyy-mm-dd
        /// text.
        /// </summary>
        public static async Task<List<(int Id, string Nombre, string? Puesto, int Anios, string Ingreso)>> DelAnioAsync(IDbConnection db, DateTime d0, DateTime d1)
        {
            const string sql = @"
                SELECT e.Id, e.NombreCompleto AS Nombre, p.Nombre AS Puesto,
                       DATEDIFF(year, e.IngresoFecha, @d0) AS Anios,
                       CONVERT(varchar(10), e.IngresoFecha, 23) AS Ingreso
                FROM ECP_EmpleadoExpediente e
                LEFT JOIN ECP_Puesto p ON p.Id = e.PuestoId
                WHERE e.Estatus='ACTIVO' AND e.IngresoFecha IS NOT NULL
                  AND YEAR(@d0) > YEAR(e.IngresoFecha)
                  AND DATEADD(year, YEAR(@d0) - YEAR(e.IngresoFecha), e.IngresoFecha) BETWEEN @d0 AND @d1
                ORDER BY DAY(e.IngresoFecha), MONTH(e.IngresoFecha), e.Id";
            return (await db.QueryAsync<(int, string, string? Puesto, int Anios, string Ingreso)>(sql, new { d0, d1 })).ToList();
        }

        /// <summary>
        /// The TOP 1 subquery yields a null Puesto when the position Id has no catalogue row,
        /// rather than dropping the employee.
        /// </summary>
        public static Task<(string? Nombre, string? Puesto, DateTime? Ingreso)> NombrePuestoIngresoAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(string?, string?, DateTime?)>(@"        SELECT e.NombreCompleto AS Nombre,
               (SELECT TOP 1 p.Nombre FROM ECP_PuestoCatalogo p WHERE p.Id=e.PuestoId) AS Puesto,
               e.IngresoFecha AS Ingreso
        FROM ECP_EmpleadoExpediente e WHERE e.DatosPersonalesCompletos=@id", new { id });

        /// <summary>
        /// T is mapped by column name, so it needs members named Nombre, CentroId, Usuario and
        /// Estatus. With no matching row, the result is default(T).
        /// </summary>
        public static Task<T?> ParaBajaAsync<T>(IDbConnection db, int id, IDbTransaction tx) =>
            db.QueryFirstOrDefaultAsync<T>(
                "SELECT NombreCompleto AS Nombre, CentroTrabajoId AS CentroId, Usuario, Estatus FROM ECP_EmpleadoExpediente WHERE DatosPersonalesCompletos=@id", new { id }, tx);

        /// <summary>
        /// Covers active files only; any identifier column can be null, so callers must handle
        /// missing codes, credentials or PINs.
        /// </summary>
        public static Task<IEnumerable<(int Id, string? Nombre, string? Codigo, string? Creds, string? Pin, int? CentroId)>> IdentificadoresAsync(IDbConnection db) =>
            db.QueryAsync<(int, string?, string?, string?, string?, int?)>(
                "SELECT Id, NombreCompleto AS Nombre, Codigo, Credenciales AS Creds, PinHash AS Pin, CentroTrabajoId AS CentroId FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO'");

        public static async Task<bool> TienePinAsync(IDbConnection db)
        {
            // EXISTS can stop at the first active file with a PIN. A null result falls back to 0
            // through GetValueOrDefault, which reads as false.
            int? n = await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN EXISTS (SELECT 1 FROM ECP_EmpleadoExpediente WHERE Estatus='ACTIVO' AND PinHash IS NOT NULL) THEN 1 ELSE 0 END");
            return n.GetValueOrDefault() == 1;
        }

        public static async Task<List<EmpUbicacion>> ParaUbicacionAsync(IDbConnection db, int? id = null)
        {
            // The Id filter is added only when id has a value; with null, the query is not
            // narrowed to one employee.
            var sql = "" + (id.HasValue ? "WHERE e.Id=@id" : "") + "";
            return (await db.QueryAsync<EmpUbicacion>(sql, new { id })).ToList();
        }

        public static async Task<List<(int, DateTime)>> ActasFaltasAsync(IDbConnection db, IEnumerable<int> expedientes)
        {
            // Duplicate file Ids are removed before the query. An empty input returns an empty
            // list without calling the server for the list query, and the list is also empty when
            // the preceding scalar check returns false.
            var ids = expedientes.Distinct().ToArray();
            if (ids.Length == 0 || !await db.ExecuteScalarAsync<bool>("", null))
                return new List<(int, DateTime)>();
            return (await db.QueryAsync<(int, DateTime)>("", new { ids, p = "" })).ToList();
        }
    }
}
