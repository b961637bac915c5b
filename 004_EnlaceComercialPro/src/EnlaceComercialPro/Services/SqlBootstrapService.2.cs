using System.Security.Cryptography;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Servicio C# para auto-bootstrap del login least-privilege ecp_app.
///
/// Dado credenciales SA del cliente (proporcionadas manualmente en UI), el servicio:
/// 1. Conecta con SA y enumera BDs BriteVex/CRM/Contabilidad
/// 2. Genera password random 40 chars (CSPRNG)
/// 3. Ejecuta script ECP_SqlBootstrap_LeastPriv.sql como SA con placeholders reemplazados
/// 4. Verifica con validaciones SQL (V1-V6)
/// 5. Rota ConexionIBC en Persistent.json
/// 6. Rollback automatico si falla
/// </summary>
[System.Reflection.Obfuscation(Feature = "rename", ApplyToMembers = true)]
public class SqlBootstrapService
{
    private readonly ILogger<SqlBootstrapService> _logger;
    private readonly IConfiguration _config;
    private const string SAFE_PASSWORD_ALPHABET = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

    public SqlBootstrapService(ILogger<SqlBootstrapService> logger, IConfiguration config)
    {
        _logger = logger;
        _config = config;
    }

    /// <summary>
    /// Ejecuta el bootstrap completo.
    /// </summary>
    public async Task<BootstrapResult> ExecuteBootstrapAsync(BootstrapRequest req)
    {
        var result = new BootstrapResult { Steps = new List<string>() };
        string? rollbackConn = null;
        string? rollbackLogin = null;

        try
        {
            // Paso 1 — Conectar con SA (test simple)
            var saConnString = BuildSaConnectionString(req);
            result.Steps.Add("Probando conexion con SA...");
            await TestConnectionAsync(saConnString);
            result.Steps.Add("[OK] Conexion SA valida");

            // Paso 2 — Enumerar BDs BriteVex/CRM/Contabilidad
            result.Steps.Add("Enumerando BDs BriteVex/CRM/Contabilidad...");
            var bdsDetectadas = await EnumerarBdsAsync(saConnString);
            result.Steps.Add($"[OK] BDs detectadas: BriteVex={bdsDetectadas.BritevexDbs.Count}, CRM={(bdsDetectadas.CrmDb != null ? "1" : "0")}, Contabilidad={bdsDetectadas.ContabilidadDbs.Count}");
            result.BdsDetectadas = bdsDetectadas;

            // Paso 3 — Generar password random 40 chars alfanumerico
            var ecpAppLogin = string.IsNullOrWhiteSpace(req.EcpAppLoginName) ? "ecp_app" : req.EcpAppLoginName!.Trim();
            // The generated password is used only in memory and in the script; it is never added
            // to Steps or the logs.
            var ecpAppPassword = GenerateSecurePassword(40);
            result.Steps.Add($"[OK] Password generado ({ecpAppPassword.Length} chars alfanumerico cripto-seguro)");

            // Paso 4 — Ejecutar script SQL como SA (CREATE LOGIN + USER + GRANT)
            result.Steps.Add("Ejecutando bootstrap SQL como SA para crear login [" + ecpAppLogin + "]...");
            rollbackConn = saConnString;
            rollbackLogin = ecpAppLogin;
            await ExecuteBootstrapScriptAsync(saConnString, ecpAppLogin, ecpAppPassword, bdsDetectadas);
            result.Steps.Add($"[OK] Login [" + ecpAppLogin + "] creado con permisos minimos");

            // Paso 5 — Construir ECP_APP conn string AHORA (necesario para warmup + validaciones)
            var firstTargetDb = bdsDetectadas.BritevexDbs.FirstOrDefault() ?? bdsDetectadas.CrmDb;
            // The login already exists from step 4, so it has to be dropped before returning, or
            // it would be left behind without a usable catalog.
            if (string.IsNullOrEmpty(firstTargetDb))
            {
                await RollbackBootstrapAsync(saConnString, ecpAppLogin);
                result.Steps.Add("[FAIL] No hay BD BriteVex ni CRM para usar como InitialCatalog de ecp_app.");
                result.Success = false;
                result.Error = "Sin BD BriteVex/CRM, ecp_app no tendria USER mapeado en ningun lado.";
                return result;
            }
            var ecpAppConn = BuildEcpAppConnectionString(req, ecpAppLogin, ecpAppPassword, firstTargetDb);
            result.Steps.Add($"[INFO] InitialCatalog de ecp_app = {firstTargetDb}");

            // Paso 6 — Warmup post-CREATE LOGIN con backoff 250/750/1500ms.
            // Sin warmup, la primera conexion puede fallar con "Login failed" pese a que el
            // login existe correctamente en sys.sql_logins.
            result.Steps.Add("Warmup post-CREATE LOGIN (esperando propagacion de hash en SQL Server)...");
            Exception? warmupError = null;
            bool warmupOk = false;
            // The delay runs before every attempt, including the first. The worst case waits 250 +
            // 750 + 1500 = 2500 ms before giving up.
            int[] backoffMs = { 250, 750, 1500 };
            for (int attempt = 1; attempt <= backoffMs.Length; attempt++)
            {
                try
                {
                    await Task.Delay(backoffMs[attempt - 1]);
                    // Each attempt opens a fresh connection, and it is disposed at the end of the
                    // try block.
                    await using var warmConn = new Microsoft.Data.SqlClient.SqlConnection(ecpAppConn);
                    await warmConn.OpenAsync();
                    warmupOk = true;
                    // The cumulative delay is the sum of the delays used so far. Success on
                    // attempt 2 reports 250 + 750 = 1000 ms.
                    result.Steps.Add($"[OK] Warmup exitoso en intento {attempt} (delay acumulado {backoffMs.Take(attempt).Sum()}ms)");
                    break;
                }
                catch (Microsoft.Data.SqlClient.SqlException ex)
                {
                    warmupError = ex;
                    result.Steps.Add($"[WARN] Warmup intento {attempt}/{backoffMs.Length} fallo - SqlException Number={ex.Number} State={ex.State}: {ex.Message}");
                }
                catch (Exception ex)
                {
                    warmupError = ex;
                    result.Steps.Add($"[WARN] Warmup intento {attempt}/{backoffMs.Length} fallo - {ex.GetType().Name}: {ex.Message}");
                }
            }
            // The single V0-Warmup entry keeps Validations non-empty, so the caller sees why the
            // V1-V6 checks never ran.
            if (!warmupOk)
            {
                var msg = $"Warmup de ecp_app fallo despues de {backoffMs.Length} intentos. Ultimo error: {warmupError?.Message}";
                await RollbackBootstrapAsync(saConnString, ecpAppLogin);
                result.Steps.Add($"[FAIL] {msg}");
                result.Success = false;
                result.Error = msg;
                result.Validations = new List<ValidationResult>
                {
                    new() { Name = "V0-Warmup", Passed = false, Error = warmupError?.Message ?? "unknown" },
                };
                return result;
            }

            // Paso 7 — Verificar permisos efectivos de ecp_app (V1-V6)
            result.Steps.Add("Validando permisos efectivos de ecp_app (V1-V6)...");
            var validations = await RunPostBootstrapValidationsAsync(ecpAppConn, bdsDetectadas);
            result.Validations = validations;

            // There is one V3 entry per BriteVex database, so a single database without db_owner
            // is enough to trigger the rollback.
            if (validations.Any(v => !v.Passed))
            {
                var fallidas = validations.Where(v => !v.Passed).Select(v => v.Name);
                var msg = $"Validaciones fallaron: {string.Join(", ", fallidas)}. Rollback ejecutado.";
                await RollbackBootstrapAsync(saConnString, ecpAppLogin);
                result.Steps.Add($"[FAIL] {msg}");
                result.Success = false;
                result.Error = msg;
                return result;
            }
            result.Steps.Add($"[OK] {validations.Count(v => v.Passed)} validaciones pasadas");

            // Paso 8 — Actualizar Persistent.json
            result.Steps.Add("Rotando ConexionIBC en Persistent.json (DPAPI)...");
            // Rotation happens only after all validations pass, so the stored connection is never
            // switched to an unverified login.
            var updater = new PersistentConfigRotator(_logger);
            updater.RotateConexionIBC(ecpAppConn, saConnString);
            result.Steps.Add("[OK] Persistent.json actualizado + ConexionIBC_Backup retenido 30d");

            result.Steps.Add("");
            result.Steps.Add("=== BOOTSTRAP COMPLETADO EXITOSAMENTE ===");
            result.Steps.Add($"Login least-privilege: {ecpAppLogin}");
            result.Steps.Add($"SA password NO se persiste en el Portal (Sprint 2 lo moverá al SDK Bridge vault).");

            result.Success = true;
            result.EcpAppLogin = ecpAppLogin;
            return result;
        }
        catch (Exception ex)
        {
            // Failures are returned as a result instead of being thrown, so callers read Success
            // and Error.
            _logger.LogError(ex, "[SqlBootstrap] Excepcion no manejada en ExecuteBootstrapAsync");
            if (rollbackConn != null && rollbackLogin != null)
                await RollbackBootstrapAsync(rollbackConn, rollbackLogin);
            result.Steps.Add($"[FAIL] {ex.Message}");
            result.Success = false;
            result.Error = ex.Message;
            return result;
        }
    }

    /// <summary>
    /// Solo prueba la conexion SA — util cuando el cliente no quiere bootstrap pero si "test connection".
    /// </summary>
    public async Task TestSaConnectionAsync(BootstrapRequest req)
    {
        var connString = BuildSaConnectionString(req);
        await TestConnectionAsync(connString);
    }

    private string BuildSaConnectionString(BootstrapRequest req)
    {
        var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder
        {
            DataSource = req.ServerInstance ?? "localhost",
            InitialCatalog = string.IsNullOrWhiteSpace(req.InitialDatabase) ? "master" : req.InitialDatabase,
            UserID = "sa",
            Password = req.SaPassword,
            ConnectTimeout = 15,
            TrustServerCertificate = true,
            Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Optional
        };
        return builder.ToString();
    }

    private string BuildEcpAppConnectionString(BootstrapRequest req, string login, string password, string initialDatabase)
    {
        // ecp_app NUNCA debe usar InitialCatalog=master — no tiene USER mapeado ahi.
        // El llamador DEBE proveer la BD BriteVex/CRM concreta donde ecp_app tiene USER.
        if (string.IsNullOrWhiteSpace(initialDatabase))
        {
            throw new ArgumentException("initialDatabase es obligatorio para ecp_app conn string (no usar master)", nameof(initialDatabase));
        }
        var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder
        {
            DataSource = req.ServerInstance ?? "localhost",
            InitialCatalog = initialDatabase,
            UserID = login,
            Password = password,
            ConnectTimeout = 15,
            TrustServerCertificate = true,
            Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Optional
        };
        return builder.ToString();
    }

    private static async Task TestConnectionAsync(string connString)
    {
        await using var conn = new Microsoft.Data.SqlClient.SqlConnection(connString);
        await conn.OpenAsync();
        await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT @@VERSION", conn);
        var ver = await cmd.ExecuteScalarAsync();
        // The connection is counted as valid only if the server actually answered a query, not
        // just if the open succeeded.
        if (ver == null)
        {
            throw new InvalidOperationException("Conexion SQL OK pero @@VERSION devolvio null.");
        }
    }

    /// <summary>
    /// Enumera BDs BriteVex sin filtrar por nombre: acepta las BDs en linea que NO esten en la
    /// lista de exclusion de sistema y valida positivamente que tengan al menos 2 de las 3 tablas
    /// canonicas (docDocument, orgBusinessEntity, engDocumentFolio).
    /// Detecta ademas la BD CRM y las BDs de Contabilidad (patron ct_*).
    /// </summary>
    private async Task<BdsDetectadas> EnumerarBdsAsync(string saConn)
    {
        var result = new BdsDetectadas { BritevexDbs = new List<string>(), ContabilidadDbs = new List<string>() };

        await using var conn = new Microsoft.Data.SqlClient.SqlConnection(saConn);
        await conn.OpenAsync();

        // 1) Candidatas: BDs en sys.databases que NO son del sistema base (master/tempdb/model/msdb)
        //    ni marcadas como CRM/DB_Directory/ADD_Catalogos/master catalogs conocidos.
        var candidates = new List<string>();
        // state = 0 keeps only online databases. [_] makes the underscore literal in LIKE.
        // 'ct[_A-Za-z]%' matches "ct" followed by an underscore or a letter; those are collected
        // as Contabilidad below, so they are left out of the BriteVex candidates.
        await using (var cmd = new Microsoft.Data.SqlClient.SqlCommand(
            @"SELECT name FROM sys.databases WHERE state = 0
              AND name NOT IN ('master','tempdb','model','msdb','EnlaceCRM','parttech',
                              'GeneralesSQL','ComercialSP','DB_Directory','ADD_Catalogos')
              AND name NOT LIKE 'document[_]%' AND name NOT LIKE 'other[_]%'
              AND name NOT LIKE 'ct[_A-Za-z]%'
              ORDER BY name", conn))
        await using (var reader = await cmd.ExecuteReaderAsync())
        {
            while (await reader.ReadAsync()) candidates.Add(reader.GetString(0));
        }

        // 2) Por cada candidata, valida que tenga al menos 2 de las 3 tablas canonicas.
        //    Si las tiene, la incluye — no filtra por nombre.
        foreach (var bd in candidates)
        {
            try
            {
                // USE switches the shared connection's database for every later command on it; the
                // CRM and ct queries below read sys.databases, which is server-wide, so they are
                // unaffected by whichever candidate was selected last.
                await using var cmd = new Microsoft.Data.SqlClient.SqlCommand(
                    $"USE [{bd.Replace("]", "]]")}]; SELECT COUNT(*) FROM sys.tables WHERE name IN ('docDocument','orgBusinessEntity','engDocumentFolio')", conn);
                // A 5 s timeout keeps a slow database from stalling enumeration. Any error on a
                // candidate is swallowed, so that database is just not listed.
                cmd.CommandTimeout = 5;
                var score = Convert.ToInt32(await cmd.ExecuteScalarAsync());
                // A candidate counts with any 2 of the 3 tables. For example, docDocument plus
                // orgBusinessEntity without engDocumentFolio gives a score of 2 and is accepted.
                if (score >= 2) result.BritevexDbs.Add(bd);
            }
            catch { /* skip BDs no accesibles */ }
        }

        // Detectar CRM BD
        await using (var cmd = new Microsoft.Data.SqlClient.SqlCommand(
            "SELECT name FROM sys.databases WHERE name = 'EnlaceCRM' AND state = 0", conn))
        {
            // ExecuteScalar returns null when no row matches, so CrmDb stays null when EnlaceCRM
            // is absent or offline.
            var crm = await cmd.ExecuteScalarAsync() as string;
            result.CrmDb = crm;
        }

        // Detectar BDs Contabilidad (patron ct_*).
        await using (var cmd = new Microsoft.Data.SqlClient.SqlCommand(
            "SELECT name FROM sys.databases WHERE name LIKE 'ct[_A-Za-z]%' AND state = 0 ORDER BY name", conn))
        await using (var reader = await cmd.ExecuteReaderAsync())
        {
            while (await reader.ReadAsync()) result.ContabilidadDbs.Add(reader.GetString(0));
        }

        return result;
    }

    /// <summary>
    /// Ejecuta el script ECP_SqlBootstrap_LeastPriv.sql reemplazando sus placeholders
    /// (login, password y BDs) antes de enviarlo con SqlCommand.
    /// </summary>
    private async Task ExecuteBootstrapScriptAsync(string saConn, string login, string password, BdsDetectadas bds)
    {
        // El login se pega en el script: solo se aceptan identificadores simples.
        if (!System.Text.RegularExpressions.Regex.IsMatch(login, @"^[A-Za-z0-9_]{1,128}$"))
            throw new ArgumentException("Nombre de login invalido: solo letras, digitos y '_'.", nameof(login));

        // Buscar el script bootstrap en múltiples paths posibles (multi-entorno)
        var scriptPath = Path.Combine(AppContext.BaseDirectory, "Scripts", "TOOLS", "ECP_SqlBootstrap_LeastPriv.sql");
        // The path under the base directory is tried first; the current directory is only the
        // fallback.
        if (!File.Exists(scriptPath))
        {
            scriptPath = Path.Combine(Directory.GetCurrentDirectory(), "Scripts", "TOOLS", "ECP_SqlBootstrap_LeastPriv.sql");
        }
        if (!File.Exists(scriptPath))
            throw new FileNotFoundException("Script ECP_SqlBootstrap_LeastPriv.sql no encontrado en Scripts/TOOLS/", scriptPath);

        var script = File.ReadAllText(scriptPath, System.Text.Encoding.UTF8);
        // These are plain text replacements. The database lists are joined with '|', so the script
        // must split on that character. An empty list or a missing CRM becomes an empty string.
        // Quotes are doubled so the password stays a valid T-SQL literal even if the alphabet
        // gains a quote.
        script = script
            .Replace("__PLACEHOLDER_LOGIN__", login)
            .Replace("__PLACEHOLDER_PASSWORD__", password.Replace("'", "''"))
            .Replace("__PLACEHOLDER_BD_LORLEREL__", string.Join("|", bds.BritevexDbs))
            .Replace("__PLACEHOLDER_BD_CONTABILIDAD__", string.Join("|", bds.ContabilidadDbs))
            .Replace("__PLACEHOLDER_BD_CRM__", bds.CrmDb ?? "");

        await using var conn = new Microsoft.Data.SqlClient.SqlConnection(saConn);
        await conn.OpenAsync();

        // Capturar PRINTs del script para auditoria
        var prints = new List<string>();
        // The handler is attached before execution so PRINT output is captured both for the
        // success log and for the failure message.
        conn.InfoMessage += (s, e) => { foreach (Microsoft.Data.SqlClient.SqlError err in e.Errors) prints.Add(err.Message); };

        await using var cmd = new Microsoft.Data.SqlClient.SqlCommand(script, conn);
        cmd.CommandTimeout = 60;
        try
        {
            await cmd.ExecuteNonQueryAsync();
        }
        catch (Microsoft.Data.SqlClient.SqlException ex)
        {
            _logger.LogError(ex, "[SqlBootstrap] Script SQL fallo. PRINTs capturados:\n{Prints}", string.Join("\n", prints));
            // This wraps the SQL error together with the captured PRINTs. The caller's catch then
            // reports it as a failed result.
            throw new InvalidOperationException($"Bootstrap SQL fallo: {ex.Message}. Detalles: {string.Join(" | ", prints)}", ex);
        }

        _logger.LogInformation("[SqlBootstrap] Script ejecutado OK. PRINTs:\n{Prints}", string.Join("\n", prints));
    }

    /// <summary>
    /// Validaciones post-bootstrap — confirma que ecp_app tiene permisos suficientes
    /// y NO tiene permisos excesivos (defense in-depth).
    /// </summary>
    private async Task<List<ValidationResult>> RunPostBootstrapValidationsAsync(string ecpAppConn, BdsDetectadas bds)
    {
        var results = new List<ValidationResult>();

        // V1: connect successful
        results.Add(await Validate("V1-Connect", async () =>
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            return conn.State == System.Data.ConnectionState.Open;
        }));

        // V2: VIEW ANY DATABASE (verificar mediante sys.databases count > 0)
        results.Add(await Validate("V2-ViewAnyDatabase", async () =>
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.databases", conn);
            var count = Convert.ToInt32(await cmd.ExecuteScalarAsync());
            return count > 0;
        }));

        // V3: db_owner en cada BD BriteVex
        foreach (var bd in bds.BritevexDbs)
        {
            results.Add(await Validate($"V3-DbOwner-{bd}", async () =>
            {
                // This copies the ecp_app connection with only the catalog changed. If no USER is
                // mapped in that database, OpenAsync throws and Validate records the failure.
                var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(ecpAppConn) { InitialCatalog = bd };
                await using var conn = new Microsoft.Data.SqlClient.SqlConnection(builder.ToString());
                await conn.OpenAsync();
                await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT IS_ROLEMEMBER('db_owner')", conn);
                // IS_ROLEMEMBER can return NULL. Convert.ToInt32 on DBNull throws
                // InvalidCastException, which Validate records as a failure.
                return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
            }));
        }

        // V4: db_owner en CRM
        if (!string.IsNullOrEmpty(bds.CrmDb))
        {
            results.Add(await Validate($"V4-DbOwner-CRM-{bds.CrmDb}", async () =>
            {
                var builder = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(ecpAppConn) { InitialCatalog = bds.CrmDb };
                await using var conn = new Microsoft.Data.SqlClient.SqlConnection(builder.ToString());
                await conn.OpenAsync();
                await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT IS_ROLEMEMBER('db_owner')", conn);
                return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
            }));
        }

        // V5: NOT IN sysadmin
        results.Add(await Validate("V5-NoSysadmin", async () =>
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT IS_SRVROLEMEMBER('sysadmin')", conn);
            // This passes only on 0. A NULL result throws and counts as a failure.
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 0;
        }));

        // V6: dbcreator para ops futuras
        results.Add(await Validate("V6-DbCreator", async () =>
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(ecpAppConn);
            await conn.OpenAsync();
            await using var cmd = new Microsoft.Data.SqlClient.SqlCommand("SELECT IS_SRVROLEMEMBER('dbcreator')", conn);
            return Convert.ToInt32(await cmd.ExecuteScalarAsync()) == 1;
        }));

        return results;
    }

    /// <summary>
    /// Every exception is turned into a failed result, so one failing check never stops the
    /// remaining ones.
    /// </summary>
    private static async Task<ValidationResult> Validate(string name, Func<Task<bool>> check)
    {
        try
        {
            var passed = await check();
            return new ValidationResult { Name = name, Passed = passed, Error = passed ? null : "Check returned false" };
        }
        catch (Microsoft.Data.SqlClient.SqlException sqlEx)
        {
            // Capturar detalles del error SQL para debug post-failure.
            return new ValidationResult
            {
                Name = name,
                Passed = false,
                Error = $"SqlException Number={sqlEx.Number} State={sqlEx.State} Class={sqlEx.Class} LineNumber={sqlEx.LineNumber}: {sqlEx.Message}"
            };
        }
        catch (Exception ex)
        {
            return new ValidationResult { Name = name, Passed = false, Error = ex.GetType().Name + ": " + ex.Message };
        }
    }

    /// <summary>
    /// Rollback en caso de error post-bootstrap: elimina el login ecp_app del SQL Server.
    /// Se ejecuta si la creacion fue exitosa pero un paso posterior fallo.
    /// </summary>
    private async Task RollbackBootstrapAsync(string saConn, string login)
    {
        // loginSafe is for the N'...' string literal and loginBracket is for the [identifier],
        // since each needs different escaping.
        var loginSafe = login.Replace("'", "''");
        var loginBracket = login.Replace("]", "]]");
        try
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(saConn);
            await conn.OpenAsync();

            // Listar todas las BDs en linea (salvo las de sistema) donde ecp_app pueda tener USER mapeado.
            var bds = new List<string>();
            // This lists every online non-system database, not just the detected ones, so a USER
            // created anywhere by the script is also found.
            await using (var listCmd = new Microsoft.Data.SqlClient.SqlCommand(
                "SELECT name FROM sys.databases WHERE state = 0 AND name NOT IN ('master','tempdb','model','msdb') ORDER BY name", conn))
            await using (var reader = await listCmd.ExecuteReaderAsync())
            {
                while (await reader.ReadAsync()) bds.Add(reader.GetString(0));
            }

            // DROP USER en cada BD y luego DROP LOGIN. Orden inverso al CREATE.
            var droppedUsers = 0;
            // USERs are dropped before the login, so none is left orphaned. A database that fails
            // is logged and skipped, and the loop continues with the rest.
            foreach (var bd in bds)
            {
                try
                {
                    await using var dropCmd = new Microsoft.Data.SqlClient.SqlCommand(
                        $@"USE [{bd.Replace("]", "]]")}]; " +
                        $@"IF EXISTS (SELECT 1 FROM sys.database_principals WHERE name = N'{loginSafe}') " +
                        $@"BEGIN DROP USER [{loginBracket}]; SELECT 1 AS dropped; END " +
                        $@"ELSE SELECT 0 AS dropped", conn);
                    dropCmd.CommandTimeout = 10;
                    var r = await dropCmd.ExecuteScalarAsync();
                    if (Convert.ToInt32(r) == 1) { droppedUsers++; _logger.LogWarning("[SqlBootstrap] ROLLBACK - USER {Login} dropeado de BD {Bd}", login, bd); }
                }
                catch (Exception skipBdEx)
                {
                    _logger.LogWarning("[SqlBootstrap] ROLLBACK - BD {Bd} skip ({Err})", bd, skipBdEx.Message);
                }
            }

            // Paso final: DROP LOGIN
            await using (var dropLoginCmd = new Microsoft.Data.SqlClient.SqlCommand(
                $@"IF EXISTS (SELECT 1 FROM sys.server_principals WHERE name = N'{loginSafe}') " +
                $@"DROP LOGIN [{loginBracket}]", conn))
            {
                dropLoginCmd.CommandTimeout = 10;
                await dropLoginCmd.ExecuteNonQueryAsync();
            }

            _logger.LogWarning("[SqlBootstrap] ROLLBACK COMPLETO - login {Login} + {Users} USERs huerfanos eliminados", login, droppedUsers);
        }
        catch (Exception ex)
        {
            // Errors are swallowed because every caller is already returning a failure result;
            // throwing here would replace that result with the rollback error.
            _logger.LogError(ex, "[SqlBootstrap] ROLLBACK fallo - intervencion manual requerida (DROP USER+LOGIN {Login})", login);
            // No throw — rollback best-effort; el caller ya esta en error path.
        }
    }

    private static string GenerateSecurePassword(int length)
    {
        // CSPRNG cripto-seguro
        var bytes = new byte[length];
        using (var rng = RandomNumberGenerator.Create())
        {
            rng.GetBytes(bytes);
        }
        var sb = new System.Text.StringBuilder(length);
        for (int i = 0; i < length; i++)
        {
            // Each random byte is reduced modulo the 62-character alphabet. For example, byte 200
            // gives 200 % 62 = 14, which is 'O'. The output always has exactly `length`
            // characters.
            sb.Append(SAFE_PASSWORD_ALPHABET[bytes[i] % SAFE_PASSWORD_ALPHABET.Length]);
        }
        return sb.ToString();
    }
}

/// <summary>
/// A null or whitespace EcpAppLoginName becomes "ecp_app". Any other value is trimmed and must
/// match ^[A-Za-z0-9_]{1,128}$, or the script step throws.
/// </summary>
public class BootstrapRequest
{
    /// <summary>SA password — UNICAMENTE para enrolment. NO se persiste.</summary>
    public string SaPassword { get; set; } = "";
    public string? ServerInstance { get; set; }
    public string? InitialDatabase { get; set; }
    public string? EcpAppLoginName { get; set; }
}

public class BootstrapResult
{
    public bool Success { get; set; }
    public List<string> Steps { get; set; } = new();
    public string? EcpAppLogin { get; set; }
    public BdsDetectadas? BdsDetectadas { get; set; }
    public List<ValidationResult> Validations { get; set; } = new();
    public string? Error { get; set; }
}

/// <summary>
/// The two lists keep the name order returned by their queries. CrmDb is null when EnlaceCRM is not
/// online.
/// </summary>
public class BdsDetectadas
{
    public List<string> BritevexDbs { get; set; } = new();
    public string? CrmDb { get; set; }
    public List<string> ContabilidadDbs { get; set; } = new();
}

/// <summary>
/// Error is null only when Passed is true.
/// </summary>
public class ValidationResult
{
    public string Name { get; set; } = "";
    public bool Passed { get; set; }
    public string? Error { get; set; }
}
