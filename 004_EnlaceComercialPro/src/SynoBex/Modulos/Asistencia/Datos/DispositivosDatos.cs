/*
 * Reads and writes kiosk rows in one table through Dapper, one SQL batch per method, always keyed
 * by the API id except for the token lookup, which matches the stored hash in C02. The connection
 * comes from the caller and is never opened, closed or wrapped in a transaction here, so the row
 * itself is the only state the methods share. PIN lockout takes several calls in turn:
 * PinBloqueoHastaAsync reads C16, SumarFalloPinAsync raises C17 and returns the new count in the
 * same batch, BloquearPinAsync stores the time passed in, and LimpiarFallosPinAsync clears both
 * columns. None of these methods decides how many failures trigger a lock or how long it lasts.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace SynoBex.Modulos.Asistencia.Datos;

/// <summary>
/// Kioscos de reloj. Los consulta el panel (listado, alta y baja) y el propio kiosco con su app:
/// validar el token al arrancar y anotar "visto ahora" en cada reenganche. SQL a pelo, sin EF.
/// </summary>
public static class DispositivosDatos
{
    /// <summary>¿Existe la tabla del kiosco?</summary>
    public static async Task<bool> ExisteTablaAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES " +
            "WHERE TABLE_NAME = 'MIC!00_TAlmacenReloj') " +
            "THEN 1 ELSE 0 END;") == 1;

    /// <summary>El kiosco identificado por su token (c02). Null si no existe o no tiene token.</summary>
    public static Task<DispositivoKiosco?> ActivoPorTokenAsync(IDbConnection db, string tokenHash) =>
        db.QueryFirstOrDefaultAsync<DispositivoKiosco?>("""
                                                        SELECT API AS Id, C07 AS Nombre, C04 AS CentroId, C06 AS Activo
                                                        FROM MIC!00_TAlmacenReloj
                                                        WHERE C02 = @h;
                                                        """, new { h = tokenHash });

    /// <summary>Anota "visto ahora" y la última IP.</summary>
    public static Task TocarAsync(IDbConnection db, int id, string? ip) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C01 = GETDATE(), C11 = @ip WHERE API = @id;
                        """, new { id, ip });

    /// <summary>Fija el reloj en vivo del kiosco: su zona y su desfase respecto al del servidor.</summary>
    public static Task RelojAsync(IDbConnection db, int id, string? zona, int? offsetMin, int? desfaseSeg) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C12 = @zona, C13 = @off, C14 = @des
                        WHERE API = @id;
                        """, new { id, zona, off = offsetMin, des = desfaseSeg });

    /// <summary>
    /// Todos los kioscos con su reloj en vivo, para que el CEO los vea a la vez. Sin los campos del
    /// reloj (migrado aun no aplicado) se sirve una lista vacía.
    /// </summary>
    public static async Task<IEnumerable<(int Id, string Nombre, int? CentroId, string? Activo, int? OffsetMin,
        int? DesfaseSeg, DateTime? Vista)>> RelojesAsync(IDbConnection db)
    {
        // Probes INFORMATION_SCHEMA for column C13 alone, so its presence stands in for the whole
        // set of live-clock columns this query reads. The CASE always yields 1 or 0, and comparing
        // with 1 also turns a null scalar into false. If the table does not exist, no row matches
        // and the flag is false rather than an error.
        var tieneReloj = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS " +
            "WHERE TABLE_NAME = 'MIC!00_TAlmacenReloj' AND COLUMN_NAME = 'C13') THEN 1 ELSE 0 END;") == 1;
        // When the column exists, Dapper fills each value tuple by column position, not by alias,
        // so the SELECT order must match the tuple order (Id, Nombre, CentroId, Activo, OffsetMin,
        // DesfaseSeg, Vista). Rows are ordered by C07, the name. Otherwise an empty array of the
        // same tuple type is returned, which gives callers a list they can always enumerate
        // instead of a null or a query error.
        return tieneReloj
            ? await db.QueryAsync<(int, string, int?, string?, int?, int?, DateTime?)>(
                """
                SELECT API AS Id, C07 AS Nombre, C04 AS CentroId, C06 AS Activo, C13 AS OffsetMin,
                       C14 AS DesfaseSeg, C01 AS Vista
                FROM MIC!00_TAlmacenReloj ORDER BY C07;
                """)
            : Array.Empty<(int, string, int?, string?, int?, int?, DateTime?)>();
    }

    /// <summary>Textura del kiosco para que no caiga la cámara del móvil. Null la quita.</summary>
    public static Task CamaraAsync(IDbConnection db, int id, string? cam) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C15 = @cam WHERE API = @id;
                        """, new { cam, id });

    /// <summary>Hasta cuándo está bloqueado el PIN del kiosco. Null si no lo está.</summary>
    public static Task<DateTime?> PinBloqueoHastaAsync(IDbConnection db, int id) =>
        db.ExecuteScalarAsync<DateTime?>("""
                                         SELECT C16 FROM MIC!00_TAlmacenReloj WHERE API = @id;
                                         """, new { id });

    /// <summary>Suma un fallo y devuelve los fallos seguidos.</summary>
    public static Task<int> SumarFalloPinAsync(IDbConnection db, int id) =>
        db.ExecuteScalarAsync<int>("""
                                   UPDATE MIC!00_TAlmacenReloj SET C17 = ISNULL(C17, 0) + 1 WHERE API = @id;
                                   SELECT C17 FROM MIC!00_TAlmacenReloj WHERE API = @id;
                                   """, new { id });

    /// <summary>Bloquea el PIN del kiosco hasta una fecha.</summary>
    public static Task BloquearPinAsync(IDbConnection db, int id, DateTime hasta) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C16 = @h WHERE API = @id;
                        """, new { id, h = hasta });

    /// <summary>Limpia los fallos del PIN.</summary>
    public static Task LimpiarFallosPinAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C16 = NULL, C17 = 0 WHERE API = @id;
                        """, new { id });

    /// <summary>Lista cruda para el panel. El servicio la traduce a view models.</summary>
    public static Task<IEnumerable<object>> ListaAsync(IDbConnection db) =>
        db.QueryAsync("""
                      SELECT API AS Id, C07 AS Nombre, C04 AS CentroId, C06 AS Activo, C02 AS TokenHash, C01 AS Vista,
                        C10 AS Usuario, D02 AS Alta
                      FROM MIC!00_TAlmacenReloj ORDER BY C07;
                      """);

    /// <summary>Actualiza un kiosco. Devuelve filas afectadas.</summary>
    public static Task<int> ActualizarAsync(IDbConnection db, int id, string nombre, int? centroId,
                                            bool activo, string tokenHash) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj
                        SET C07 = @nombre, C04 = @c, C06 = @act, C02 = @h
                        WHERE API = @id;
                        """, new { id, nombre, c = centroId, act = activo, h = tokenHash });

    /// <summary>¿La tabla del kiosco ya tiene la columna del modo facial (c09)?</summary>
    public static Task<bool> TieneModoFacialAsync(IDbConnection db) =>
        db.ExisteColumnaAsync("MIC!00_TAlmacenReloj", "C09");

    /// <summary>Centro del kiosco.</summary>
    public static Task<(int Id, int? CentroId)> CentroAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int Id, int? CentroId)>(
            "SELECT API AS Id, C04 AS CentroId FROM MIC!00_TAlmacenReloj WHERE API = @id",
            new { id });

    /// <summary>Activa o no el modo facial de un kiosco.</summary>
    public static Task PonerModoFacialAsync(IDbConnection db, int id, bool activo) =>
        db.ExecuteAsync("UPDATE MIC!00_TAlmacenReloj SET C09 = @a WHERE API = @id",
            new { a = activo, id });

    /// <summary>Da de alta un kiosco y devuelve su id.</summary>
    public static Task<int> InsertarAsync(IDbConnection db, string nombre, int? centroId, string tokenHash, string? usuario) =>
        db.ExecuteScalarAsync<int>("""
                                   INSERT INTO MIC!00_TAlmacenReloj (C07, C04, C02, C06, D02, C10)
                                   VALUES (@nombre, @c, @h, 1, GETDATE(), @u);
                                   SELECT @@IDENTITY;
                                   """, new { nombre, c = centroId, h = tokenHash, u = usuario });

    /// <summary>
    /// El kiosco anuncia su versión y el bloqueo con el que arranca. Las columnas solo
    /// existen si se aplicó el migrado aditivo: sin ellas la consulta falla.
    /// </summary>
    public static Task AppAsync(IDbConnection db, int id, string? version, string? bloqueo) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C18 = @version, C19 = @bloqueo WHERE API = @id;
                        """, new { id, version, bloqueo });

    /// <summary>
    /// Datos extra de un kiosco para el panel: la app que tiene puesta (versión y bloqueo del último
    /// aviso) y si ya tiene anotado un código de salida.
    /// </summary>
    public static Task<(string? AppVersion, int? AppActualizada, string? AppBloqueo, bool TieneCodigoSalida)>
        ParaCodigoAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string?, int?, string?, bool)>(
            """
            SELECT C18 AS AppVersion, C19 AS AppActualizada, C20 AS AppBloqueo,
                   CASE WHEN C21 IS NOT NULL THEN CAST(1 AS bit) ELSE CAST(0 AS bit) END AS TieneCodigoSalida
            FROM MIC!00_TAlmacenReloj WHERE API = @id
            """, new { id });

    /// <summary>Anota el código de salida pedido por un usuario para el kiosco.</summary>
    public static Task AnotarSalidaAsync(IDbConnection db, int id, string? usuario) =>
        db.ExecuteAsync("""
                        UPDATE MIC!00_TAlmacenReloj SET C20 = @usuario, C21 = GETDATE() WHERE API = @id;
                        """, new { id, usuario });

    /// <summary>Las últimas salidas anotadas de un kiosco (usuario y cuándo), para el panel.</summary>
    public static Task<IEnumerable<(string Usuario, DateTime Fecha)>> SalidasAsync(IDbConnection db, int id, int max = 5) =>
        db.QueryAsync<(string, DateTime)>("""
                                          SELECT TOP (@max) D01 AS Usuario, D02 AS Fecha
                                          FROM MIC!01_Detalle_AlmacenReloj
                                          WHERE c01 = 'CODIGO-SALIDA' AND api = @id
                                          ORDER BY API DESC;
                                          """, new { id, max });
}
