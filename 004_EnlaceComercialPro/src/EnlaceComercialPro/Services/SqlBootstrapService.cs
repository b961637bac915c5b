/*
 * Provisions a restricted SQL Server login for the hub in one pass, driven by
 * ExecuteBootstrapAsync. It checks the sa connection and lists online user databases, sorting them
 * by signature tables and by name. It then fills the placeholders of a SQL script file, runs the
 * script as sa, opens the new login's connection with retries and runs permission checks on it.
 * Every outcome is reported through a BootstrapResult whose Steps list collects progress lines,
 * and any failure after the script has run calls RollbackBootstrapAsync to drop the users and
 * login by name. Only a fully validated connection string reaches PersistentConfigRotator, and the
 * sa string is rebuilt from the request on every public call, so the service keeps no per-request
 * state.
 */
using System.ServiceProcess;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

[System.Reflection.Obfuscation(Exclude = true, ApplyToMembers = true)]
public class SqlBootstrapService
{
    /// <summary>
    /// Used for script, rollback and failure logging, and handed to PersistentConfigRotator at the
    /// end of a successful run.
    /// </summary>
    private readonly ILogger<SqlBootstrapService> _logger;
    /// <summary>
    /// 62 letters and digits; GenerateSecurePassword maps each random byte onto it by remainder, so
    /// generated passwords never contain quotes, semicolons or other punctuation.
    /// </summary>
    private const string SAFE_PASSWORD_ALPHABET = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

    public SqlBootstrapService(ILogger<SqlBootstrapService> logger, IConfiguration config)
    {
        _logger = logger;
    }

    /// <summary>
    /// Executes the SQL bootstrap with given parameters. Returns structured result.
    /// </summary>
    public async Task<BootstrapResult> ExecuteBootstrapAsync(BootstrapRequest req)
    {
        // Steps is created up front so every return path, including the outer catch, can append to
        // it and the caller sees the trail up to the point of failure.
        var result = new BootstrapResult { Steps = new List<string>() };
        string? rollbackConn = null;
        string? rollbackLogin = null;
        try
        {
            // The same sa string is reused for enumeration, the script and any rollback, so all of
            // them target the server and initial database chosen by the request.
            var saConnString = BuildSaConnectionString(req);

            // Step 1: Test SA connection
            result.Steps.Add("Probando conexion SA a SQL Server...");
            // Throws on failure, which the outer catch turns into Success = false with the
            // exception message; nothing has been created on the server at this point.
            await TestConnectionAsync(saConnString);
            result.Steps.Add("Conexion SA OK.");

            // Step 2: Enumerate BDs
            result.Steps.Add("Enumerando bases de datos disponibles...");
            var bds = await EnumerarBdsAsync(saConnString);
            // Example: two signature-matching databases, a CRM match and no accounting match give
            // "  - 2 BDs Britevex detectadas, CRM: si, Contabilidad: 0".
            result.Steps.Add($"  - {bds.BritevexDbs.Count} BDs Britevex detectadas, CRM: {(bds.CrmDb != null ? "si" : "no")}, Contabilidad: {bds.ContabilidadDbs.Count}");
            result.BdsDetectadas = bds;

            // Step 3: Resolve login
            var login = string.IsNullOrWhiteSpace(req.EcpAppLoginName) ? "ecp_app" : req.EcpAppLoginName.Trim();
            // Blank names fall back to "ecp_app"; any other name is trimmed and must start with
            // "ecp_" in any letter case, so "ECP_ventas" passes and "ventas" is refused before
            // anything is created.
            if (!login.StartsWith("ecp_", StringComparison.OrdinalIgnoreCase))
            {
                result.Success = false;
                result.Error = "El nombre de login debe empezar con 'ecp_' por seguridad de naming.";
                result.Steps.Add("ERROR: nombre de login invalido.");
                return result;
            }

            // Only the length is written to Steps; the value itself goes only into the script and
            // the login's connection string.
            var password = GenerateSecurePassword(48);
            result.Steps.Add($"Generando password: {password.Length} chars aleatorios.");
            result.Steps.Add($"Creando login {login} con DENY en BDs sensibles...");

            // Step 4: Execute bootstrap SQL script
            rollbackConn = saConnString;
            rollbackLogin = login;
            await ExecuteBootstrapScriptAsync(saConnString, login, password, bds);
            // ExecuteBootstrapScriptAsync throws on a missing script or a SQL error, so reaching
            // this line means the script completed, the login exists, and each later failure path
            // calls RollbackBootstrapAsync.
            result.Steps.Add($"Login {login} creado + DENY aplicados en BDs sensibles.");

            // Step 5: Test ecp_app connection to validate it works
            var initialDb = bds.BritevexDbs.FirstOrDefault() ?? bds.CrmDb;
            // The first BritevexDbs entry wins, otherwise the CRM database; the login's connection
            // needs a non-empty initial catalog, so with neither found the new login is dropped
            // and the run ends.
            if (string.IsNullOrWhiteSpace(initialDb))
            {
                await RollbackBootstrapAsync(saConnString, login);
                result.Steps.Add("ROLLBACK: Hub solo tiene BD 'master' accesible. Cancelando para no inyectar credencial inutil.");
                result.Success = false;
                result.Error = "Hub sin BDs ECP/CRM detectadas. El login fue revertido para evitar inestabilidad.";
                return result;
            }

            // Same data source as the sa string, but signing in as the new login with its
            // generated password and the chosen initial catalog.
            var ecpAppConn = BuildEcpAppConnectionString(req, login, password, initialDb);
            result.Steps.Add($"Probando connection string: integrated_security=false + InitialCatalog={initialDb}");
            result.Steps.Add("Validando que la connection funciona...");

            // Self-healing: retry con backoff si CONNECTION_FAILURE (server SQL puede demorar en
            // aceptar nuevo login recien creado). Hasta 3 intentos con 250/750/1500 ms de delay.
            Exception? lastSqlEx = null;
            bool connectionOk = false;
            // Each attempt waits before it opens, so even the first try is delayed 250 ms; success
            // on attempt 2 reports 250+750 = 1000 ms, and three failures add up to the 2500 ms
            // named in the rollback message.
            var backoffsMs = new[] { 250, 750, 1500 };
            for (int attempt = 1; attempt <= backoffsMs.Length; attempt++)
            {
                try
                {
                    await Task.Delay(backoffsMs[attempt - 1]);
                    // A fresh connection per attempt, closed by await using right after the open
                    // succeeds, since only the ability to sign in is being tested here.
                    await using var testConn = new SqlConnection(ecpAppConn);
                    await testConn.OpenAsync();
                    connectionOk = true;
                    result.Steps.Add($"Validacion OK (intento {attempt}/3, tras {backoffsMs.Take(attempt).Sum()}ms).");
                    break;
                }
                catch (SqlException sqlEx)
                {
                    // Only the last failure is kept; it supplies the diagnostic text and the Error
                    // of the single ecpAppConnection entry reported when all attempts fail.
                    lastSqlEx = sqlEx;
                    result.Steps.Add($"Intento {attempt}/3 fallo: SQL #{sqlEx.Number} state {sqlEx.State}: {sqlEx.Message}");
                }
                catch (Exception ex)
                {
                    // Any other exception type is recorded and retried the same way, reported with
                    // its type name instead of an error number.
                    lastSqlEx = ex;
                    result.Steps.Add($"Intento {attempt}/3 fallo: {ex.GetType().Name}: {ex.Message}");
                }
            }

            if (!connectionOk)
            {
                var diagnose = $"Validacion fallo tras 3 reintentos (total 2500ms espera): {lastSqlEx?.Message}";
                await RollbackBootstrapAsync(saConnString, login);
                result.Steps.Add($"ROLLBACK: {diagnose}");
                result.Success = false;
                result.Error = diagnose;
                // Validations holds only the connection entry here because
                // RunPostBootstrapValidationsAsync is not reached on this path.
                result.Validations = new List<ValidationResult> { new() { Name = "ecpAppConnection", Passed = false, Error = lastSqlEx?.Message ?? "Unknown" } };
                return result;
            }

            result.Steps.Add("Iniciando validacion de read-only attempts contra ECP tables...");
            // Every check runs even after one fails, each on its own connection, so the list
            // reports all results at once.
            var validations = await RunPostBootstrapValidationsAsync(ecpAppConn, bds);
            result.Validations = validations;

            // A single failed check is enough to drop the login; the failed names are joined into
            // Error, e.g. "denyWrite, canSelect".
            if (validations.Any(v => !v.Passed))
            {
                var validationsFailed = validations.Where(v => !v.Passed).Select(v => v.Name);
                var rollbackReason = $"Validaciones criticas fallaron: {string.Join(", ", validationsFailed)}. Rollback automatico aplicado.";
                await RollbackBootstrapAsync(saConnString, login);
                result.Steps.Add($"ROLLBACK: {rollbackReason}");
                result.Success = false;
                result.Error = rollbackReason;
                return result;
            }
            else
            {
                result.Steps.Add($"Validaciones OK: {validations.Count(v => v.Passed)} pasaron.");
            }

            // Inject connection string al appsettings.Produccion.json del Hub.
            result.Steps.Add("Actualizando appsettings.Produccion.json del Hub con el SQL cliente (rotacion atomica)...");
            // Runs only after every check has passed, so the hub's settings only receive a
            // connection string that has signed in and passed validation; the sa string is passed
            // along with it.
            new PersistentConfigRotator(_logger).RotateConexionIBC(ecpAppConn, saConnString);
            result.Steps.Add("  - connection string inyectada con verificacion.");

            result.Steps.Add("");
            result.Steps.Add("=== Setup completado ===");
            result.Steps.Add($"Login: {login}");
            result.Steps.Add($"Acceso: LECTURA UNICAMENTE (CONNECT + SELECT en tablas ECP; DENY DML global)");
            // EcpAppLogin is set only on this path; failed results carry Error instead.
            result.Success = true;
            result.EcpAppLogin = login;
            return result;
        }
        catch (Exception ex)
        {
            // Catches failures from any step, including the script and the settings update, and
            // returns them as a result rather than throwing, so callers always get a
            // BootstrapResult.
            _logger.LogError(ex, "Bootstrap SQL fallo.");
            if (rollbackConn != null && rollbackLogin != null)
                await RollbackBootstrapAsync(rollbackConn, rollbackLogin);
            result.Steps.Add($"ROLLBACK: {ex.Message}");
            result.Success = false;
            result.Error = ex.Message;
            return result;
        }
    }

    /// <summary>
    /// Test que el connection string del operator (SA) funciona antes de bootstrap.
    /// </summary>
    public async Task TestSaConnectionAsync(BootstrapRequest req)
    {
        // Same @@VERSION check as the first bootstrap step, creating nothing; here failures reach
        // the caller as exceptions instead of a result.
        var saConnString = BuildSaConnectionString(req);
        await TestConnectionAsync(saConnString);
    }

    // ---- internal helpers ----

    private string BuildSaConnectionString(BootstrapRequest req) =>
        new SqlConnectionStringBuilder
        {
            DataSource = req.ServerInstance ?? ".\\SQLEXPRESS",
            InitialCatalog = string.IsNullOrWhiteSpace(req.InitialDatabase) ? "master" : req.InitialDatabase,
            UserID = "sa",
            Password = req.SaPassword,
            ConnectTimeout = 15,
            TrustServerCertificate = true,
            Encrypt = true
        }.ToString();

    /// <summary>
    /// ExecuteBootstrapAsync checks the empty catalog before calling, so the ArgumentException only
    /// guards other callers; ServerInstance falls back to the local SQLEXPRESS instance exactly as
    /// the sa string does, keeping both on one server.
    /// </summary>
    private string BuildEcpAppConnectionString(BootstrapRequest req, string login, string password, string initialDatabase)
    {
        // InitialCatalog DEBE ser NO vacio apuntando a una BD ECP/Britevex —
        // SQL Server rechaza el login con error 18456 state 11 "USE Database is not granted".
        if (string.IsNullOrWhiteSpace(initialDatabase))
        {
            throw new ArgumentException("InitialCatalog no puede ser vacio para un Hub con cuenta zero-write. Debe apuntar a una BD Britevex/ECP donde la cuenta tenga CONNECT explicito.", nameof(initialDatabase));
        }
        return new SqlConnectionStringBuilder
        {
            DataSource = req.ServerInstance ?? ".\\SQLEXPRESS",
            InitialCatalog = initialDatabase,
            UserID = login,
            Password = password,
            ConnectTimeout = 15,
            TrustServerCertificate = true,
            Encrypt = true
        }.ToString();
    }

    private static async Task TestConnectionAsync(string connString)
    {
        await using var conn = new SqlConnection(connString);
        await conn.OpenAsync();
        await using var cmd = new SqlCommand("SELECT @@VERSION", conn);
        var version = await cmd.ExecuteScalarAsync();
        if (version == null) throw new InvalidOperationException("Connection test returned null.");
    }

    /// <summary>
    /// One sa connection serves all queries. Database ids above 4 skip the system databases, and
    /// only ONLINE ones are scanned for signature tables; the CRM and accounting picks then use
    /// name patterns over all databases without those filters.
    /// </summary>
    private async Task<BdsDetectadas> EnumerarBdsAsync(string saConn)
    {
        var result = new BdsDetectadas { BritevexDbs = new(), ContabilidadDbs = new() };
        await using var conn = new SqlConnection(saConn);
        await conn.OpenAsync();

        // Enumerate user DBs
        var dbNames = new List<string>();
        await using (var cmd = new SqlCommand("SELECT name FROM sys.databases WHERE database_id > 4 AND state_desc = 'ONLINE' ORDER BY name", conn))
        await using (var reader = await cmd.ExecuteReaderAsync())
        {
            while (await reader.ReadAsync())
            {
                dbNames.Add(reader.GetString(0));
            }
        }

        // For each DB check signature tables
        foreach (var db in dbNames)
        {
            try
            {
                // The database name is bracket-quoted with any ] doubled, e.g. a]b becomes [a]]b],
                // so it stays a single identifier inside the three-part name.
                await using var cmd = new SqlCommand(
                    $"SELECT COUNT(*) FROM [{db.Replace("]", "]]")}].sys.tables t WHERE t.name IN ('MGW10003', 'admDocumentos', 'CRM_Cotizaciones')",
                    conn);
                // A 5 second limit per database plus the empty catch below means an unreachable or
                // slow database is left out instead of ending enumeration.
                cmd.CommandTimeout = 5;
                var count = (int)(await cmd.ExecuteScalarAsync() ?? 0);
                // Two of the three table names are required; a database holding only one of them,
                // e.g. just CRM_Cotizaciones, is not added.
                if (count >= 2)
                    result.BritevexDbs.Add(db);
            }
            catch { /* skip db unreachable */ }
        }

        // CRM specific (by name or table)
        await using (var cmd = new SqlCommand("SELECT TOP 1 name FROM sys.databases WHERE name LIKE 'CRM%' OR name LIKE '%ECP%'", conn))
        {
            var crmResult = await cmd.ExecuteScalarAsync();
            // TOP 1 without ORDER BY returns any one match; with no match the scalar is null and
            // CrmDb stays null.
            result.CrmDb = crmResult as string;
        }

        // Contabilidad specific
        await using (var cmd = new SqlCommand("SELECT name FROM sys.databases WHERE name LIKE '%Contabilidad%' OR name LIKE '%fiscales%'", conn))
        await using (var reader = await cmd.ExecuteReaderAsync())
        {
            while (await reader.ReadAsync())
            {
                result.ContabilidadDbs.Add(reader.GetString(0));
            }
        }

        return result;
    }

    /// <summary>
    /// The script is looked up under the application base directory, then under the current
    /// directory; if neither holds it, FileNotFoundException ends the run before any SQL is sent.
    /// </summary>
    private async Task ExecuteBootstrapScriptAsync(string saConn, string login, string password, BdsDetectadas bds)
    {
        // Read script template from the application directory.
        var scriptPath = Path.Combine(AppContext.BaseDirectory, "any-other-operations", "sql-server", "bootstrap-ecp-access.sql");
        if (!System.IO.File.Exists(scriptPath))
        {
            // Fallback: current directory (dev layout)
            scriptPath = Path.Combine(Directory.GetCurrentDirectory(), "any-other-operations", "sql-server", "bootstrap-ecp-access.sql");
        }
        if (!System.IO.File.Exists(scriptPath))
            throw new FileNotFoundException("Bootstrap script not found", scriptPath);

        // Single quotes in login and password are then doubled, the T-SQL escape inside string
        // literals; database lists are inserted as comma-joined names, and a missing CrmDb becomes
        // an empty string.
        var scriptSql = System.IO.File.ReadAllText(scriptPath, System.Text.Encoding.UTF8);

        // Reemplazar placeholders del template
        // - {{EcpAppLoginName}} -> login override (default "ecp_app" si vacio)
        // - Password literal -> password generado
        // - BritevexDbs/ContabilidadDbs/CrmDb -> lists
        scriptSql = scriptSql
            .Replace("{{EcpAppLoginName}}", login.Replace("'", "''"))
            .Replace("{{EcpAppLoginPassword}}", password.Replace("'", "''"))
            .Replace("{{BritevexDbs}}", string.Join(",", bds.BritevexDbs))
            .Replace("{{ContabilidadDbs}}", string.Join(",", bds.ContabilidadDbs))
            .Replace("{{CrmDb}}", bds.CrmDb ?? "");

        await using var conn = new SqlConnection(saConn);
        await conn.OpenAsync();

        // Capture PRINT statements + RAISERROR text del script para diag verbose
        var prints = new List<string>();
        // Attached before execution so every PRINT and informational message from the script is
        // collected in order for both the success log and the error text.
        conn.InfoMessage += (_, e) =>
        {
            foreach (SqlError err in e.Errors) prints.Add(err.Message);
        };

        await using var cmd = new SqlCommand(scriptSql, conn);
        // Allows up to two minutes for the whole script, which is sent as a single command.
        cmd.CommandTimeout = 120;
        try
        {
            await cmd.ExecuteNonQueryAsync();
        }
        catch (SqlException ex)
        {
            _logger.LogError(ex, "Bootstrap script SQL execution failed. Last PRINTs: {Prints}", string.Join(" | ", prints));
            // Wraps the SQL error together with the collected PRINT text, so the result's Error
            // shows how far the script got.
            throw new InvalidOperationException($"Bootstrap SQL error: {ex.Message}. Ultimos PRINTs: {string.Join(" | ", prints)}", ex);
        }

        _logger.LogInformation("Bootstrap script executed OK. PRINTs: {Prints}", string.Join(" | ", prints));
    }

    /// <summary>
    /// Post-bootstrap validations: la cuenta conecta, lee metadata, accede a las BDs
    /// Britevex/CRM, no tiene permisos de escritura y si de lectura.
    /// </summary>
    private async Task<List<ValidationResult>> RunPostBootstrapValidationsAsync(string ecpAppConn, BdsDetectadas bds)
    {
        // Each check goes through Validate, which turns false results and exceptions into failed
        // entries, so one failing check never stops the ones after it; checks 5 and 6 use
        // DB_NAME() on the base connection, so they test only the initial catalog.
        var validations = new List<ValidationResult>();

        // 1. Connection works (obvious but verify)
        validations.Add(await Validate("ecpAppConnection", async () =>
        {
            await using var conn = new SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            return conn.State == System.Data.ConnectionState.Open;
        }));

        // 2. Can SELECT on sys.tables (public metadata)
        validations.Add(await Validate("canSelectPublicMetadata", async () =>
        {
            await using var conn = new SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new SqlCommand("SELECT COUNT(*) FROM sys.tables", conn);
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) > 0;
        }));

        // 3. Can connect to each Britevex DB
        foreach (var db in bds.BritevexDbs)
        {
            validations.Add(await Validate($"canConnect-{db}", async () =>
            {
                // Copies the login's connection string and swaps only the initial catalog, so each
                // listed database is tested with its own sign-in.
                var dbConn = new SqlConnectionStringBuilder(ecpAppConn) { InitialCatalog = db }.ToString();
                await using var conn = new SqlConnection(dbConn);
                await conn.OpenAsync();
                await using var cmd = new SqlCommand("SELECT 1", conn);
                return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
            }));
        }

        // 4. Can connect to the CRM DB
        if (!string.IsNullOrWhiteSpace(bds.CrmDb))
        {
            validations.Add(await Validate($"canConnectCrm-{bds.CrmDb}", async () =>
            {
                var crmConn = new SqlConnectionStringBuilder(ecpAppConn) { InitialCatalog = bds.CrmDb }.ToString();
                await using var conn = new SqlConnection(crmConn);
                await conn.OpenAsync();
                await using var cmd = new SqlCommand("SELECT 1", conn);
                return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
            }));
        }

        // 5. No write permission
        validations.Add(await Validate("denyWrite", async () =>
        {
            await using var conn = new SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new SqlCommand("SELECT HAS_PERMS_BY_NAME(DB_NAME(), 'DATABASE', 'INSERT')", conn);
            // HAS_PERMS_BY_NAME gives 1 when the permission is held and 0 when not, so passing
            // needs exactly 0 for INSERT on the current database.
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 0;
        }));

        // 6. Read permission
        validations.Add(await Validate("canSelect", async () =>
        {
            await using var conn = new SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new SqlCommand("SELECT HAS_PERMS_BY_NAME(DB_NAME(), 'DATABASE', 'SELECT')", conn);
            // Mirrors the INSERT check but requires 1 for SELECT.
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
        }));

        return validations;
    }

    /// <summary>
    /// Never throws: SqlException details (number, state, class, line) and other exceptions become
    /// Error text, and a plain false result gets "Returned false".
    /// </summary>
    private static async Task<ValidationResult> Validate(string name, Func<Task<bool>> check)
    {
        try
        {
            var ok = await check();
            return new ValidationResult { Name = name, Passed = ok, Error = ok ? null : "Returned false" };
        }
        catch (SqlException sqlEx)
        {
            return new ValidationResult
            {
                Name = name,
                Passed = false,
                Error = $"SQL #{sqlEx.Number} state {sqlEx.State} class {sqlEx.Class} line {sqlEx.LineNumber}: {sqlEx.Message}"
            };
        }
        catch (Exception ex)
        {
            return new ValidationResult { Name = name, Passed = false, Error = $"{ex.GetType().Name}: {ex.Message}" };
        }
    }

    /// <summary>
    /// Rollback: DROP USER en cada BD de usuario donde exista y despues DROP LOGIN.
    /// </summary>
    private async Task RollbackBootstrapAsync(string saConn, string login)
    {
        // Two escapes for two uses: the literal doubles single quotes for the N'...' comparisons,
        // the identifier doubles ] for the bracketed DROP targets; e.g. ecp_a'b] gives
        // N'ecp_a''b]' and [ecp_a'b]]].
        var loginLiteral = login.Replace("'", "''");
        var loginIdentifier = login.Replace("]", "]]");
        try
        {
            await using var conn = new SqlConnection(saConn);
            await conn.OpenAsync();

            // state = 0 selects online databases, matching the ONLINE filter of enumeration; every
            // online user database is checked, not only those detected earlier, so a matching user
            // is removed wherever it exists.
            var allDbsSql = "SELECT name FROM sys.databases WHERE database_id > 4 AND state = 0 ORDER BY name";
            var dbsToCheck = new List<string>();
            await using (var cmd = new SqlCommand(allDbsSql, conn))
            await using (var reader = await cmd.ExecuteReaderAsync())
            {
                while (await reader.ReadAsync()) dbsToCheck.Add(reader.GetString(0));
            }

            var droppedUsers = 0;
            foreach (var dbName in dbsToCheck)
            {
                try
                {
                    // USE switches the shared connection's database, and the batch returns 1 only
                    // when a principal with the login's name existed and was dropped, 0 otherwise.
                    var dropUserSql = $@"
                    USE [{dbName.Replace("]", "]]")}];
                    IF EXISTS (SELECT 1 FROM sys.database_principals WHERE name = N'{loginLiteral}')
                    BEGIN
                        DROP USER [{loginIdentifier}];
                        SELECT 1;
                    END
                    ELSE SELECT 0;";
                    await using var userCmd = new SqlCommand(dropUserSql, conn);
                    userCmd.CommandTimeout = 30;
                    if (Convert.ToInt32(await userCmd.ExecuteScalarAsync()) == 1)
                    {
                        droppedUsers++;
                        _logger.LogInformation("DB user [{Login}] dropped from [{Db}]", login, dbName);
                    }
                }
                catch (Exception ex)
                {
                    // A failure in one database is logged at information level and the loop moves
                    // on to the remaining databases.
                    _logger.LogInformation("DB user no se pudo dropear en [{Db}]: {Error}", dbName, ex.Message);
                }
            }

            // The login is dropped after its users; the IF EXISTS guard makes a repeated rollback,
            // or one for a login never created, do nothing.
            var dropLoginSql = $@"
                IF EXISTS (SELECT 1 FROM sys.server_principals WHERE name = N'{loginLiteral}')
                    DROP LOGIN [{loginIdentifier}]";
            await using (var loginCmd = new SqlCommand(dropLoginSql, conn))
            {
                loginCmd.CommandTimeout = 30;
                await loginCmd.ExecuteNonQueryAsync();
            }

            _logger.LogInformation("Rollback completado: login [{Login}] dropeado, {Count} DB users eliminados.", login, droppedUsers);
        }
        catch (Exception ex)
        {
            // Rollback errors are logged and swallowed, so the caller's own failure message is
            // what reaches the result.
            _logger.LogError(ex, "Rollback del login [{Login}] fallo.", login);
        }
    }

    /// <summary>
    /// Generate cryptographically secure password con high entropy.
    /// </summary>
    private static string GenerateSecurePassword(int length)
    {
        // One random byte per character; byte value modulo 62 picks the symbol, e.g. byte 200
        // gives 200 % 62 = 14, the letter O.
        var bytes = new byte[length];
        using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
        {
            rng.GetBytes(bytes);
        }
        var sb = new System.Text.StringBuilder(length);
        for (int i = 0; i < length; i++)
        {
            sb.Append(SAFE_PASSWORD_ALPHABET[bytes[i] % SAFE_PASSWORD_ALPHABET.Length]);
        }
        return sb.ToString();
    }
}
