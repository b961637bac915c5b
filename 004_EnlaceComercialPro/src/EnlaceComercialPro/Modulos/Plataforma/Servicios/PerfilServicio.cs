/*
 * The backup data RespaldosServicio reads and writes, written from its callers over the tables the
 * source's own backup SQL uses: policy as Clave/Valor rows of ECP_Configuracion, history and audit in
 * ECP_LogAuditoria, databases from sys.databases. The table of backup runs appears in no file
 * (TablaCorridas, compile-only ""), so CorridasMigradas answers false and the run summary is not read.
 * The restore test is RESTORE VERIFYONLY on the chosen file, one at a time, its outcome logged.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PerfilServicio
{
    /// <summary>
    /// Dapper fills Clave and Valor by column name; Valor stays null when the stored value is NULL.
    /// </summary>
    public sealed class Parametro
    {
        public string Clave { get; set; } = "";
        public string? Valor { get; set; }
    }

    private const string TablaCorridas = "";
    private const string SqlResumenCorridas = "";
    private const string SqlCorridasRecientes = "";

    /// <summary>
    /// Dapper expands this array into an IN list; a key with no row simply yields no Parametro.
    /// </summary>
    private static readonly string[] ClavesPolitica =
    {
        ReglasRespaldos.PrmHabilitado, ReglasRespaldos.PrmHora, ReglasRespaldos.PrmDestino, ReglasRespaldos.PrmRetencion,
        ReglasRespaldos.PrmListaBases, ReglasRespaldos.PrmIncluirContabilidad, ReglasRespaldos.PrmFormatoBritevex,
    };

    /// <summary>
    /// Process-wide flag: 0 when idle, 1 while a restore test runs; set by CompareExchange and
    /// reset in the task's finally.
    /// </summary>
    private static int _restaurando;

    /// <summary>
    /// Yields null both when the path key has no row and when its Valor is NULL.
    /// </summary>
    public static Task<string?> RutaRespaldos(SqlConnection db) =>
        db.QueryFirstOrDefaultAsync<string?>("SELECT Valor FROM ECP_Configuracion WHERE Clave = @clave",
            new { clave = ReglasRespaldos.PrmDestino });

    public static Task<IEnumerable<Parametro>> ParametrosExtendidos(SqlConnection db) =>
        db.QueryAsync<Parametro>("SELECT Clave, Valor FROM ECP_Configuracion WHERE Clave IN @claves", new { claves = ClavesPolitica });

    /// <summary>
    /// A different set than ClavesPolitica: the schedule hour, the enabled switch and the offsite
    /// switch.
    /// </summary>
    public static Task<IEnumerable<Parametro>> ParametrosRespaldo(SqlConnection db) =>
        db.QueryAsync<Parametro>("SELECT Clave, Valor FROM ECP_Configuracion WHERE Clave IN @claves",
            new { claves = new[] { ReglasRespaldos.PrmHora, ReglasRespaldos.PrmOffsiteHabilitado, ReglasRespaldos.PrmHabilitado } });

    public static Task<string?> BaseDatosActual(SqlConnection db) => db.QueryFirstOrDefaultAsync<string?>("SELECT DB_NAME()");

    /// <summary>
    /// Any action containing RESPALDO matches, such as the AJUSTAR_RESPALDOS rows EscribirExtendido
    /// writes; PRUEBA_RESTAURACION_* rows do not.
    /// </summary>
    public static async Task<IEnumerable<object>> Respaldos(SqlConnection db) =>
        await db.QueryAsync("SELECT TOP 50 Fecha, Usuario, Accion, Detalle FROM ECP_LogAuditoria WHERE Accion LIKE @patron ORDER BY Fecha DESC",
            new { patron = "%RESPALDO%" });

    /// <summary>
    /// The &amp;&amp; short-circuits, so with an empty table name no query is sent and the answer
    /// is false.
    /// </summary>
    public static async Task<bool> CorridasMigradas(SqlConnection db) =>
        TablaCorridas.Length > 0
        && await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@tabla) IS NULL THEN 0 ELSE 1 END", new { tabla = TablaCorridas }) == 1;

    public static Task<dynamic> ResumenCorridas(SqlConnection db) => db.QueryFirstAsync(SqlResumenCorridas);

    public static async Task<IEnumerable<object>> RespaldosRecientes(SqlConnection db) => await db.QueryAsync(SqlCorridasRecientes);

    /// <summary>
    /// database_id above 4 skips the four system databases; only ONLINE ones are listed.
    /// </summary>
    public static async Task<IReadOnlyCollection<string>> BasesRespaldables(SqlConnection db) =>
        (await db.QueryAsync<string>("SELECT name FROM sys.databases WHERE database_id > @sistema AND state_desc = @estado ORDER BY name",
            new { sistema = 4, estado = "ONLINE" })).ToList();

    public static async Task EscribirExtendido(SqlConnection db, IEnumerable<(string Clave, string Valor)> pares, string usuario, string detalle)
    {
        // Each key is upserted on its own, with no transaction; if one fails the exception
        // propagates and no audit row is written.
        foreach (var (clave, valor) in pares)
            await db.ExecuteAsync(@"IF EXISTS(SELECT 1 FROM ECP_Configuracion WHERE Clave = @clave)
                    UPDATE ECP_Configuracion SET Valor = @valor WHERE Clave = @clave
                ELSE
                    INSERT INTO ECP_Configuracion (Clave, Valor) VALUES (@clave, @valor)", new { clave, valor });
        // One audit row for the whole batch, after all keys are stored.
        await Sql.BitacoraAsync(db, usuario, "AJUSTAR_RESPALDOS", detalle);
    }

    /// <summary>Starts the read-only test in the background; false while another one runs.</summary>
    public static bool IniciarRestauracionSoloLectura(string cadena, string ruta, string archivo, string usuario)
    {
        // CompareExchange sets the flag only when it was 0 and answers the old value, so a nonzero
        // result means a test is already running.
        if (Interlocked.CompareExchange(ref _restaurando, 1, 0) != 0) return false;
        // The task is not awaited: the caller returns at once and the outcome exists only as an
        // audit row.
        _ = Task.Run(async () =>
        {
            string accion, detalle;
            try
            {
                // Opens its own connection from cadena because the work runs past the caller's
                // request.
                await using var db = new SqlConnection(cadena);
                // SQL Server reads the path as its own host sees it; the one-hour timeout (3600 s)
                // allows for large files.
                await db.ExecuteAsync("RESTORE VERIFYONLY FROM DISK = @archivo", new { archivo = Path.Combine(ruta, archivo) }, commandTimeout: 3600);
                (accion, detalle) = ("PRUEBA_RESTAURACION_OK", $"Prueba de restauración correcta: {archivo}");
            }
            catch (Exception ex)
            {
                (accion, detalle) = ("PRUEBA_RESTAURACION_FALLO", $"Prueba de restauración fallida: {archivo}: {ex.Message}");
            }
            // Logging errors are swallowed, and the finally clears the flag either way so a later
            // test can start.
            try { await using var db = new SqlConnection(cadena); await Sql.BitacoraAsync(db, usuario, accion, detalle); } catch { }
            finally { Interlocked.Exchange(ref _restaurando, 0); }
        });
        // True only means the test started, not that the file verified.
        return true;
    }
}
