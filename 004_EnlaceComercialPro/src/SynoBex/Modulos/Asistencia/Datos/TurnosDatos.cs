/*
 * Reads and writes the shift catalogue table asist.Turnos with Dapper, on a connection that the
 * caller opens and keeps. Lookups return one of three shapes: the calculation model
 * AsistenciaCalculo.Turno, the summary or row types, or dynamic rows. Listings that show a branch
 * name or rotation data use left joins to the branches and rotation tables, so a shift with
 * neither still appears. Display queries turn times into hh:mm text, while the calculation model
 * gets them as stored. The insert and update methods share one parameter builder, so both bind the
 * same names.
 */
namespace SynoBex.Modulos.Asistencia.Datos;

using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

// Acceso a datos de asist.Turnos (catálogo global de horarios).
// Recibe la conexión del llamador y participa en la transacción tx cuando llega una en curso.
public static class TurnosDatos
{
    // Catálogo de turnos activos: lo usan selectores y el pase de lista.
    public static async Task<List<AsistenciaCalculo.Turno>> ActivosAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // Entrada and Salida are read as stored rather than as text, because the calculation model
        // takes them directly. Passing tx lets this read run inside a transaction the caller
        // already has open on the same connection.
        var rows = await db.QueryAsync<AsistenciaCalculo.Turno>(
            "SELECT Id, Nombre, Tipo, Entrada, Salida, Tolerancia, Comida, Dias, " +
            "CONVERT(nvarchar(10), RotacionInicio, 23) AS RotacionInicio " +
            "FROM asist.Turnos WHERE Activo=1", transaction: tx);
        // An empty result gives an empty list, never null.
        return rows.ToList();
    }

    // Un turno por Id (independiente de Activo: resuelve el turno del empleado aunque esté inactivo).
    public static Task<AsistenciaCalculo.Turno?> ActivoPorIdAsync(IDbConnection db, int turnoId) =>
        db.QueryFirstOrDefaultAsync<AsistenciaCalculo.Turno>(
            "SELECT Id, Nombre, Tipo, Entrada, Salida, Tolerancia, Comida, Dias FROM asist.Turnos WHERE Id=@turnoId",
            new { turnoId });

    // El turno más antiguo de un centro.
    public static Task<AsistenciaCalculo.Turno?> PrimeroDelCentroAsync(IDbConnection db, int? centroId) =>
        db.QueryFirstOrDefaultAsync<AsistenciaCalculo.Turno>(
            "SELECT Id, Nombre, Tipo, Entrada, Salida, Tolerancia, Comida, Dias FROM asist.Turnos " +
            "WHERE Activo=1 AND CentroId=@centroId ORDER BY Id", new { centroId });

    // Como el anterior, pero también caen los turnos sin centro.
    public static Task<AsistenciaCalculo.Turno?> PrimeroDelCentroOSinCentroAsync(IDbConnection db, int? centroId) =>
        db.QueryFirstOrDefaultAsync<AsistenciaCalculo.Turno>(
            "SELECT Id, Nombre, Tipo, Entrada, Salida, Tolerancia, Comida, Dias FROM asist.Turnos " +
            "WHERE Activo=1 AND (CentroId=@c OR CentroId IS NULL) ORDER BY CentroId, Id", new { c = centroId });

    // Catálogo completo con la rotación de cada turno.
    public static Task<IEnumerable<dynamic>> ListaAsync(IDbConnection db) =>
        db.QueryAsync(
            "SELECT t.Id, t.Nombre, c.Nombre AS CentroNombre, t.CentroId, t.Tipo, " +
            "CONVERT(nvarchar(5), t.Entrada, 108) AS Entrada, CONVERT(nvarchar(5), t.Salida, 108) AS Salida, " +
            "t.Tolerancia, t.Comida, t.Dias, t.Activo, " +
            "ISNULL(r.Estado,0) AS RotacionEstado, CONVERT(nvarchar(5), r.Base, 108) AS RotacionBase, " +
            "r.Beneficiario AS RotacionBeneficiario, " +
            "CONVERT(nvarchar(5), r.BenefEntrada, 108) AS RotacionBenefEntrada, " +
            "CONVERT(nvarchar(5), r.BenefSalida, 108) AS RotacionBenefSalida, r.BenefDias AS RotacionBenefDias " +
            "FROM asist.Turnos t LEFT JOIN adm.Centros c ON c.Id=t.CentroId " +
            "LEFT JOIN asist.TurnoRotacion r ON r.TurnoId=t.Id ORDER BY c.Nombre, t.Nombre");

    // Rol fijo de cada turno rotativo base, como (Base, Beneficiario, Entrada del agregado, Salida del resto).
    public static async Task<List<(int, string, string, int?)>> RotativosAsync(IDbConnection db)
    {
        // Dapper fills value tuples by column position, not by name, so the SELECT order must stay
        // Base, Beneficiario, BenefEntrada, BenefSalida. Only rotation rows with Estado=2 are
        // returned.
        var rows = await db.QueryAsync<(int Base, string Beneficiario, string BenefEntrada, int? BenefSalida)>(
            "SELECT Base, Beneficiario, CONVERT(nvarchar(5), BenefEntrada, 108) AS BenefEntrada, " +
            "BenefSalida FROM asist.TurnoRotacion WHERE Estado=2");
        return rows.ToList();
    }

    // ¿El turno es de tipo 'general'? Sobre el catálogo completo (no solo los activos).
    public static async Task<bool> EsGeneralAsync(IDbConnection db, int id)
    {
        // COUNT(*) is 0 or more, so a missing Id and a shift of another type both give false.
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM asist.Turnos WHERE Id=@id AND Tipo='general'", new { id });
        return n > 0;
    }

    // ¿Otro turno de la MISMA sucursal ya se llama así?
    public static async Task<bool> NombreRepetidoAsync(IDbConnection db, int centroId, string nombre, int idExcluir)
    {
        // idExcluir keeps the shift being edited from matching itself; for a new shift, pass an Id
        // that no row has. Shifts with a null CentroId never match, because @c is always a number.
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM asist.Turnos WHERE CentroId=@c AND Nombre=@nombre AND Id<>@id",
            new { c = centroId, nombre, id = idExcluir });
        return n > 0;
    }

    // Como el anterior, pero SIN limitarse a la sucursal: ¿en cuáles aparece ya ese turno?
    public static async Task<List<(int Id, int CentroId)>> ConNombreEnCentrosAsync(IDbConnection db, string nombre)
    {
        // Every shift with that name is returned, active or not, one tuple per row, mapped by
        // column position.
        var filas = await db.QueryAsync<(int Id, int CentroId)>(
            "SELECT Id, CentroId FROM asist.Turnos WHERE Nombre=@n", new { n = nombre });
        return filas.ToList();
    }

    // Id del turno de esa sucursal y nombre (0 si no hay).
    public static async Task<int> PorNombreEnCentroAsync(IDbConnection db, int centroId, string nombre, IDbTransaction? tx)
    {
        // ExecuteScalar reads the first column of the first row. No row gives null, which
        // GetValueOrDefault turns into 0. If several rows match, the result is whichever row the
        // server returns first.
        var id = await db.ExecuteScalarAsync<int?>(
            "SELECT Id FROM asist.Turnos WHERE CentroId=@c AND Nombre=@n",
            new { c = centroId, n = nombre }, tx);
        return id.GetValueOrDefault();
    }

    // Alta básica, dentro de la transacción del llamador.
    public static Task<int> InsertarSimpleAsync(IDbConnection db, string nombre, int centroId, TimeSpan entrada, TimeSpan salida,
        int tolerancia, int comida, string dias, string usuario, IDbTransaction? tx) =>
        db.ExecuteScalarAsync<int>(
            @"INSERT INTO asist.Turnos (Nombre, CentroId, Tipo, Entrada, Salida, Tolerancia, Comida, Dias, Activo, UsuarioCreo, FechaCreo)
              OUTPUT INSERTED.Id
              VALUES (@n, @c, 'fijo', @e, @s, @tol, @com, @dias, 1, @u, SYSDATETIME())",
            new { n = nombre, c = centroId, e = entrada, s = salida, tol = tolerancia, com = comida, dias, u = usuario }, tx);

    // ¿Existe y sigue activo? (la FK lo valida también, pero éste da un mensaje claro)
    public static async Task<bool> ExisteActivoAsync(IDbConnection db, int id)
    {
        // An inactive shift and a missing one both give false.
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM asist.Turnos WHERE Id=@turno AND Activo=1", new { turno = id });
        return n > 0;
    }

    /// <summary>
    /// Returns null both when the shift does not exist and when it has no centre, so a caller that
    /// needs to tell these cases apart must check existence separately.
    /// </summary>
    public static Task<int?> CentroDeAsync(IDbConnection db, int id) =>
        db.ExecuteScalarAsync<int?>("SELECT CentroId FROM asist.Turnos WHERE Id=@turno", new { turno = id });

    // Políticas de cada turno activo: centro, tolerancia, comida y horario.
    public static async Task<List<TurnoEnlace>> ActivosResumenAsync(IDbConnection db)
    {
        // HorarioDias joins the two hh:mm values, for example "08:00 - 16:00". If either time is
        // null, SQL Server's default string concatenation makes the whole value null.
        var rows = await db.QueryAsync<TurnoEnlace>(
            @"SELECT Id, CentroId, Nombre, Tolerancia, Comida,
                CONVERT(nvarchar(5), Entrada, 108) AS Entrada,
                CONVERT(nvarchar(5), Salida, 108) AS Salida,
                Dias,
                CONVERT(nvarchar(5), Entrada, 108) + ' - ' + CONVERT(nvarchar(5), Salida, 108) AS HorarioDias
            FROM asist.Turnos WHERE Activo=1");
        return rows.ToList();
    }

    // Políticas de los turnos activos con su nombre; el centro lo resuelve el llamador.
    public static async Task<List<TurnoEnlace>> ActivosNombreCentroAsync(IDbConnection db)
    {
        // CentroId is not selected, so it keeps the default value of TurnoEnlace on every row.
        var rows = await db.QueryAsync<TurnoEnlace>(
            @"SELECT Id, Nombre, Tolerancia, Comida,
                CONVERT(nvarchar(5), Entrada, 108) AS Entrada,
                CONVERT(nvarchar(5), Salida, 108) AS Salida,
                Dias,
                CONVERT(nvarchar(5), Entrada, 108) + ' - ' + CONVERT(nvarchar(5), Salida, 108) AS HorarioDias
            FROM asist.Turnos WHERE Activo=1");
        return rows.ToList();
    }

    // Turnos de un centro, con su estado de rotación y los parámetros generales de la tabla del turno.
    public static async Task<List<TurnoCentroRow>> DelCentroAsync(IDbConnection db, int centroId, IDbTransaction? tx = null)
    {
        // There is no Activo filter, so inactive shifts of the centre are listed too, with their
        // flag. The optional tx allows the call inside a caller's transaction.
        var rows = await db.QueryAsync<TurnoCentroRow>(
            "SELECT t.Id, t.Nombre, t.Tipo, CONVERT(nvarchar(5), t.Entrada, 108) AS Entrada, CONVERT(nvarchar(5), t.Salida, 108) AS Salida, " +
            "t.Tolerancia, t.Comida, t.Dias, t.Activo, " +
            "ISNULL(r.Estado,0) AS RotacionEstado, CONVERT(nvarchar(5), r.Base, 108) AS RotacionBase, " +
            "r.Beneficiario AS RotacionBeneficiario, " +
            "CONVERT(nvarchar(5), r.BenefEntrada, 108) AS RotacionBenefEntrada, " +
            "CONVERT(nvarchar(5), r.BenefSalida, 108) AS RotacionBenefSalida, r.BenefDias AS RotacionBenefDias " +
            "FROM asist.Turnos t LEFT JOIN asist.TurnoRotacion r ON r.TurnoId=t.Id " +
            "WHERE t.CentroId=@c ORDER BY t.Nombre", new { c = centroId }, tx);
        return rows.ToList();
    }

    // Todos los turnos activos con su centro.
    public static async Task<List<TurnoCentroRow>> ActivosConCentroAsync(IDbConnection db)
    {
        // Unlike DelCentroAsync, this adds CentroId and the branch name and keeps only active
        // shifts. A shift with no centre gets a null CentroNombre from the left join.
        var rows = await db.QueryAsync<TurnoCentroRow>(
            "SELECT t.Id, t.CentroId, c.Nombre AS CentroNombre, t.Nombre, t.Tipo, " +
            "CONVERT(nvarchar(5), t.Entrada, 108) AS Entrada, CONVERT(nvarchar(5), t.Salida, 108) AS Salida, " +
            "t.Tolerancia, t.Comida, t.Dias, t.Activo, " +
            "ISNULL(r.Estado,0) AS RotacionEstado, CONVERT(nvarchar(5), r.Base, 108) AS RotacionBase, " +
            "r.Beneficiario AS RotacionBeneficiario, " +
            "CONVERT(nvarchar(5), r.BenefEntrada, 108) AS RotacionBenefEntrada, " +
            "CONVERT(nvarchar(5), r.BenefSalida, 108) AS RotacionBenefSalida, r.BenefDias AS RotacionBenefDias " +
            "FROM asist.Turnos t LEFT JOIN adm.Centros c ON c.Id=t.CentroId " +
            "LEFT JOIN asist.TurnoRotacion r ON r.TurnoId=t.Id WHERE t.Activo=1 ORDER BY t.Nombre");
        return rows.ToList();
    }

    // Para cada turno activo, el centro en el que está.
    public static async Task<Dictionary<int, int?>> CentroDeCadaActivoAsync(IDbConnection db)
    {
        // A shift with no centre maps to a null value rather than being left out.
        var filas = await db.QueryAsync<(int TurnoId, int? CentroId)>(
            "SELECT Id AS TurnoId, CentroId FROM asist.Turnos WHERE Activo=1");
        return filas.ToDictionary(x => x.TurnoId, x => x.CentroId);
    }

    // Turnos por sus IDs (en lote).
    public static async Task<List<AsistenciaCalculo.Turno>> PorIdsAsync(IDbConnection db, List<int> ids)
    {
        // Dapper expands IN @ids into one parameter per element, and an empty list returns no
        // rows. Ids that do not exist are skipped, so the result can be shorter than the list and
        // is in no set order.
        var rows = await db.QueryAsync<AsistenciaCalculo.Turno>(
            "SELECT Id, Nombre, Tipo, Entrada, Salida, Tolerancia, Comida, Dias, Activo, " +
            "CONVERT(nvarchar(10), RotacionInicio, 23) AS RotacionInicio " +
            "FROM asist.Turnos WHERE Id IN @ids", new { ids });
        return rows.ToList();
    }

    /// <summary>
    /// Holds the editable fields of one shift for both the insert and the update. CentroId may be
    /// null, which saves a shift with no centre.
    /// </summary>
    public sealed record TurnoGuardar(string Nombre, int? CentroId, TimeSpan Entrada, TimeSpan Salida,
        int Tolerancia, int Comida, string Dias, bool Activo,
        string HorarioDias, string Rotacion, DateTime? RotacionInicio, string Usuario);

    // Actualiza un turno existente.
    public static Task<int> ActualizarAsync(IDbConnection db, int id, TurnoGuardar t) =>
        db.ExecuteAsync(
            @"UPDATE asist.Turnos SET Nombre=@nombre, CentroId=@c, Entrada=@he, Salida=@hs,
                Tolerancia=@tol, Comida=@com, Dias=@dias, Activo=@act,
                UsuarioModifico=@u, FechaModifico=SYSDATETIME()
              WHERE Id=@id; SELECT @id;", Parametros(id, t));

    public static Task InsertarAsync(IDbConnection db, TurnoGuardar t) =>
        db.ExecuteAsync(
            @"INSERT INTO asist.Turnos (Nombre, CentroId, Entrada, Salida, Tolerancia, Comida, Dias, Activo,
                UsuarioCreo, FechaCreo)
              OUTPUT INSERTED.Id
              VALUES (@nombre, @c, @he, @hs, @tol, @com, @dias, @act,
                @u, SYSDATETIME())", Parametros(null, t));

    /// <summary>
    /// The property names here must match the @ placeholders in both SQL statements. Renaming one
    /// here without renaming it in the SQL leaves that placeholder unbound.
    /// </summary>
    private static object Parametros(int? id, TurnoGuardar t) =>
        new
        {
            id,
            nombre = t.Nombre, c = t.CentroId, he = t.Entrada, hs = t.Salida, tol = t.Tolerancia, com = t.Comida,
            dias = t.Dias, act = t.Activo, u = t.Usuario,
            hd = t.HorarioDias, rot = t.Rotacion, ri = t.RotacionInicio,
        };
}
