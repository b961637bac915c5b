/*
 * Brings the portal up against its SQL Server database in a fixed order. ArrancarAsync reads the
 * connection string and polls until a connection opens, then hands off to
 * InicializarConBaseDatosAsync, which checks the engine and prerequisites, seeds companies and the
 * maestra catalogue, runs migrations, confirms the master database and validates the licence. Any
 * exception in that chain leaves AppStateService in setup mode. ProgramarReconexiones then reruns
 * InicializarConBaseDatosAsync on a background task with the same connection string until it
 * succeeds, setup mode is left elsewhere, or the retry window ends. Because the public entry point
 * never throws, AppStateService carries every result out of these methods.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Maestra;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Builder;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Arranque del portal: Setup vs Install y la puesta en marcha del sistema (sondeo de la BD
/// -&gt; comprobaciones -&gt; sembrado -&gt; migraciones -&gt; BD maestra -&gt; licencia).
/// </summary>
public static class ArranquePortal
{
    /// <summary>
    /// Sondea la BD y, en cuanto la resuelve, alza el portal completo.
    /// No propaga: todo error se registra y alimenta el panel de reconexiones.
    /// </summary>
    public static async Task ArrancarAsync(WebApplication app, AppStateService appState)
    {
        // Declared outside the try so the catch can reuse it for background retries; it stays null
        // if reading configuration fails, and then no retries are scheduled.
        string? conexionSql = null;
        try
        {
            using var scope = app.Services.CreateScope();
            var config = scope.ServiceProvider.GetRequiredService<IConfiguration>();
            // Trailing semicolons are trimmed, so "Server=x;Database=y;" becomes
            // "Server=x;Database=y"; a missing key becomes an empty string and is rejected just
            // below.
            conexionSql = (config["DatabaseSettings:ConnectionString"] ?? "").TrimEnd(';');

            // An empty string throws into the catch, which sets setup mode but schedules no
            // retries because there is no string to retry with.
            if (string.IsNullOrWhiteSpace(conexionSql))
                throw new Exception("Sin cadena de conexion SQL");

            // Polling runs only here; background retries skip it and go straight to
            // InicializarConBaseDatosAsync.
            await SondarBaseDatosAsync(config, conexionSql);
            await InicializarConBaseDatosAsync(app, appState, conexionSql);
            // Reached only when every step succeeded; IsSetupMode has already been cleared inside
            // InicializarConBaseDatosAsync.
            appState.ArranqueSondeando = false;
        }
        catch (Exception ex)
        {
            // Every failure lands here, from a missing connection string to a later step such as
            // the master database check, and the portal keeps serving the setup wizard.
            appState.IsSetupMode = true;
            appState.ArranqueSondeando = false;

            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine($"[ARRANQUE] La BD no respondio: {ex.Message}");
            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine("[SETUP] Asistente de instalacion listo; acepta las reconexiones en segundo plano.");
            Console.ResetColor();

            // Reprograma con la misma cadena que habia leido el arranque.
            if (!string.IsNullOrWhiteSpace(conexionSql))
                ProgramarReconexiones(app, appState, conexionSql, ex.Message);
        }
    }

    /// <summary>
    /// Abre la conexion hasta que responde. Entre intentos espera la pausa configurada;
    /// al agotar el plazo maximo propaga el ultimo error.
    /// </summary>
    private static async Task SondarBaseDatosAsync(IConfiguration config, string conexionSql)
    {
        // The defaults give 60 seconds of polling with 2-second pauses, roughly 30 attempts. The
        // deadline is checked only after a failed attempt, so an attempt can start at 59 s and the
        // total can exceed 60 s by one connection timeout.
        var maxSegundos = config.GetValue<int?>("Arranque:SondeoMaxSegundos") ?? 60;
        var esperaMs = config.GetValue<int?>("Arranque:SondeoEsperaMs") ?? 2000;
        var sw = System.Diagnostics.Stopwatch.StartNew();
        var intento = 0;

        while (true)
        {
            intento++;
            try
            {
                // Opened synchronously and disposed at once; it only proves the server answers,
                // and no query is run.
                using (var cn = new SqlConnection(conexionSql))
                    cn.Open();

                // The success message appears only after at least one failed attempt, so a
                // first-try connection stays silent.
                if (intento > 1)
                    Console.WriteLine($"[ARRANQUE] BD disponible en el intento {intento} ({sw.Elapsed.TotalSeconds:F1}s).");
                return;
            }
            catch (Exception)
            {
                // With the defaults, a failure at 60.4 s elapsed rethrows the original exception
                // and ends the loop. A failure at 59 s falls through to the pause.
                if (sw.Elapsed.TotalSeconds >= maxSegundos)
                {
                    Console.WriteLine($"[ARRANQUE] Sondeo agotado tras {intento} intento(s) en {sw.Elapsed.TotalSeconds:F1}s.");
                    throw;
                }
            }

            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine($"[ARRANQUE] Intento {intento} sin respuesta; reintento en {esperaMs} ms.");
            Console.ResetColor();
            await Task.Delay(esperaMs);
        }
    }

    /// <summary>
    /// Silencioso: cada cierto intervalo reintenta la puesta en marcha y, en cuanto la resuelve,
    /// sube el portal sin reiniciar. Se detiene al primer exito, si el portal ya salio del setup
    /// o al agotar el plazo de reintentos.
    /// </summary>
    private static void ProgramarReconexiones(WebApplication app, AppStateService appState, string conexion, string ultimoError)
    {
        // The defaults are a retry every 10 seconds for up to 30 minutes, about 180 attempts.
        var reIntervaloSeg = app.Configuration.GetValue<int?>(ClavesConfiguracion.ReintentoIntervaloSegundos) ?? 10;
        var reMaxMin = app.Configuration.GetValue<int?>(ClavesConfiguracion.ReintentoMaxMinutos) ?? 30;

        // These fields are set before the background task starts, so the state already shows a
        // reconnection in progress when ArrancarAsync returns.
        appState.ReconexionEnCurso = true;
        appState.ReconexionDesde = DateTime.UtcNow;
        appState.ReconexionUltimoError = ultimoError;
        Console.WriteLine($"[RECONEXION] Reintentando sondeo cada {reIntervaloSeg}s durante {reMaxMin} min...");

        // Nothing awaits this task, and ArrancarAsync returns while it keeps running.
        _ = Task.Run(async () =>
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            // The loop condition receives setup mode, elapsed minutes and the limit. The delay
            // comes first in each pass, so the first retry runs one interval after the original
            // failure.
            while (ReglasArranque.SigueReconectando(appState.IsSetupMode, sw.Elapsed.TotalMinutes, reMaxMin))
            {
                await Task.Delay(TimeSpan.FromSeconds(reIntervaloSeg));
                // Checked again after the pause because setup mode may have been left while this
                // task slept.
                if (!appState.IsSetupMode)
                    break; // El portal ya salio del setup por otro camino.

                // Counts attempts actually made, so the success message reports how many
                // initialisations were tried.
                appState.ReconexionIntentos++;
                try
                {
                    // Each retry reruns the whole initialisation, including seeding and
                    // migrations, but not the polling step. A server that is still unreachable
                    // fails at the connection open inside it.
                    await InicializarConBaseDatosAsync(app, appState, conexion);
                    appState.IsSetupMode = false;
                    appState.ReconexionEnCurso = false;
                    appState.ReconexionUltimoError = null;
                    Console.WriteLine($"[RECONEXION] Portal reanudado tras {appState.ReconexionIntentos} intento(s) y {sw.Elapsed.TotalSeconds:F0}s.");
                    app.Logger.LogInformation("[RECONEXION] Portal reanudado tras {Intentos} intento(s) y {Segundos}s.",
                        appState.ReconexionIntentos, sw.Elapsed.TotalSeconds);
                    break;
                }
                catch (Exception exE)
                {
                    // Only the latest failure message is kept; it is what the final error log
                    // reports if the window runs out.
                    appState.ReconexionUltimoError = exE.Message;
                }
            }
            // Cleared on every way out of the loop: success, setup mode ended elsewhere, or the
            // time limit.
            appState.ReconexionEnCurso = false;
            // The error is logged only if the portal is still in setup mode, so exits through
            // success or another path stay quiet.
            if (appState.IsSetupMode)
                app.Logger.LogError("[RECONEXION] No se pudo alzar el portal en {Max} min. Se mantiene el setup. Ultimo error: {Error}",
                    reMaxMin, appState.ReconexionUltimoError);
        });
    }

    public static async Task InicializarConBaseDatosAsync(WebApplication app, AppStateService appState, string conexionSql)
    {
        // A fresh scope per call, because this method runs both at startup and from background
        // retries; scoped services resolved here are disposed when it returns.
        using var scope = app.Services.CreateScope();
        var config = scope.ServiceProvider.GetRequiredService<IConfiguration>();

        // An unreachable server throws here, before any diagnostics or seeding.
        using (var cn = new SqlConnection(conexionSql))
            cn.Open();

        // Version problems never stop startup; VerificarVersionSql only reports them.
        VerificarVersionSql(app, conexionSql);

        var faltantes = DiagnosticoSql.RequisitosFaltantes(conexionSql);
        // An empty list passes. Any entry prints the whole list and throws, and in a background
        // retry that message becomes the stored last error.
        if (faltantes.FirstOrDefault() != null)
        {
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine("============================================================");
            Console.WriteLine("[ARRANQUE] Faltan requisitos en la BD:");
            foreach (var faltante in faltantes)
                Console.WriteLine($"  - {faltante}");
            Console.WriteLine("[ARRANQUE] Corrijalos y reinicie el servicio.");
            Console.WriteLine("[ARRANQUE] El portal no se alzara hasta entonces.");
            Console.WriteLine("============================================================");
            Console.ResetColor();
            throw new InvalidOperationException("Faltan requisitos en la BD");
        }

        Console.ForegroundColor = ConsoleColor.Green;
        Console.WriteLine("[ARRANQUE] BD lista; sembrando empresas...");
        Console.ResetColor();

        // Both seeding steps catch their own errors, so a seeding failure never blocks migrations,
        // the master check or the licence check.
        SembrarEmpresas(app, scope.ServiceProvider, config);
        SembrarCatalogoMaestra(app, scope.ServiceProvider);

        // Migration errors are printed and then ignored, so initialisation continues even when
        // migrating fails.
        try
        {
            await MigradorEmpresas.MigrarAsync(conexionSql);
        }
        catch (Exception exM)
        {
            Console.WriteLine($"[ARRANQUE] Migraciones con error: {exM.Message}");
        }

        // This check can throw; if it does, IsSetupMode stays true and the licence is never
        // validated.
        await VerificarBaseMaestraAsync(config, conexionSql);

        // Setup mode is cleared and the ready notification sent before the licence check, so an
        // exception from the licence service propagates after the portal is already out of setup.
        appState.IsSetupMode = false;
        EventosArranque.NotificarPortalListo();
        ValidarLicenciaArranque(scope.ServiceProvider, appState);
    }

    /// <summary>
    /// Comprueba la version del motor SQL y, si procede, sube el nivel de compatibilidad.
    /// No propaga: un fallo solo se informa por consola.
    /// </summary>
    private static void VerificarVersionSql(WebApplication app, string connString)
    {
        try
        {
            using var cn = new SqlConnection(connString);
            cn.Open();
            // Version and compatibility level are read together and passed to EvaluarSql, which
            // picks exactly one of the three cases below.
            var (version, compatibilidad) = EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.VersionYCompatibilidad(cn);

            // Each case only writes to the console and log; none of them throws out of this
            // method.
            switch (ReglasArranque.EvaluarSqlServer(version, compatibilidad))
            {
                case ReglasArranque.EstadoSql.NoSoportada:
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine("============================================================");
                    Console.WriteLine($"[SQL] Version de SQL Server no soportada (version principal {version}).");
                    Console.WriteLine("[SQL] El portal necesita una version mas reciente del motor.");
                    Console.WriteLine("[SQL] Actualice la instancia antes de continuar.");
                    Console.WriteLine("[SQL] El arranque sigue, pero pueden fallar consultas.");
                    Console.WriteLine("============================================================");
                    Console.ResetColor();
                    app.Logger.LogError("[SQL] Version de SQL Server no soportada: {Version}", version);
                    break;

                case ReglasArranque.EstadoSql.SubirCompatibilidad:
                    try
                    {
                        // Runs on the same open connection. A permissions error is caught here, so
                        // the outer catch sees only failures to connect or read the version.
                        EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.SubirCompatibilidad130(cn);
                        Console.WriteLine($"[SQL] Nivel de compatibilidad {compatibilidad} actualizado.");
                        app.Logger.LogInformation("[SQL] Nivel de compatibilidad {Nivel} actualizado", compatibilidad);
                    }
                    catch (Exception exC)
                    {
                        Console.ForegroundColor = ConsoleColor.DarkYellow;
                        Console.WriteLine($"[SQL] No se pudo subir la compatibilidad {compatibilidad}: {exC.Message}");
                        Console.WriteLine("[SQL] Revise los permisos del usuario sobre la base de datos.");
                        Console.ResetColor();
                        app.Logger.LogError("[SQL] No se pudo subir la compatibilidad {Nivel}: {Error}", compatibilidad, exC.Message);
                    }
                    break;

                case ReglasArranque.EstadoSql.Ok:
                    Console.WriteLine($"[SQL] Version {version}, compatibilidad {compatibilidad}.");
                    app.Logger.LogDebug("[SQL] Version {Version}, compatibilidad {Nivel}", version, compatibilidad);
                    break;
            }
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[SQL] No se pudo comprobar la version: {ex.Message}");
        }
    }

    /// <summary>
    /// Siembra las empresas conocidas en ICompanyContext (soporte legado SQL-Users).
    /// </summary>
    private static void SembrarEmpresas(WebApplication app, IServiceProvider sp, IConfiguration config)
    {
        try
        {
            config.PurgarCachePorDeteccion();
            // Each string returned by profile seeding is logged at information level and is never
            // treated as a failure.
            foreach (var w in SqlUsersLoginService.SeedCompanyProfilesFromRegistry(config, app.Logger))
                app.Logger.LogInformation("[STARTUP] {Aviso}", w);
            var bridgeRegistry = sp.GetRequiredService<EnlaceComercialPro.Services.BridgePoolRegistry>();
            var cc = sp.GetRequiredService<ICompanyContext>();
            // Each pool entry is seeded inside its own try, so one company's failure is logged as
            // a warning and the loop moves on to the next.
            foreach (var ep in bridgeRegistry.GetAll())
            {
                try
                {
                    // connString vacía o centinela: no hay base que sembrar.
                    var connString = cc.GetConnectionStringFor(ep.EmpresaId);
                    // The sentinel match ignores case, so a sentinel data source in any casing
                    // skips the company.
                    if (string.IsNullOrWhiteSpace(connString) ||
                        connString.Contains(EnlaceComercialPro.Services.CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase))
                        continue;

                    var sembradas = SqlUsersLoginService.SeedSqlUsersTgaTablesAsync(connString, config, app.Logger);
                    // A zero count is not logged. Otherwise the count is reported against nine, as
                    // in "tablas esperadas 4/9".
                    if (sembradas > 0)
                        app.Logger.LogInformation("[STARTUP] Empresa sembrada: {Id} — tablas esperadas {N}/9", ep.EmpresaId, sembradas);
                }
                catch (Exception exS)
                {
                    app.Logger.LogWarning(exS, "[STARTUP] Sembrado falló para {Id}", ep.EmpresaId);
                }
            }
        }
        catch (Exception ex2)
        {
            // Covers failures outside the per-company try, such as resolving BridgePoolRegistry or
            // ICompanyContext; startup continues regardless.
            app.Logger.LogError(ex2, "[STARTUP] Fase de sembrado de empresas falló (no crítico)");
        }
    }

    /// <summary>
    /// Siembra el catalogo maestra (bases del pool + empresas con personal).
    /// </summary>
    private static void SembrarCatalogoMaestra(WebApplication app, IServiceProvider sp)
    {
        try
        {
            var centroEmpresas = app.Services.GetRequiredService<EnlaceComercialPro.Services.Maestra.CentroEmpresas>();
            var regPool = app.Services.GetRequiredService<BridgePoolRegistry>();

            Retry.Intentar<int>(() => regPool.GetAll().Count());
            var bridgeRegistry = sp.GetRequiredService<BridgePoolRegistry>();
            var gestorBasesSeed = app.Services.GetRequiredService<PersonalBases>();
            var catalogoEmpresas = app.Services.GetRequiredService<INominaEmpresaCatalog>();
            // For each company with staff, the name and RFC are looked up in the cached catalogue
            // by Db, ignoring case. With no match, both are null and only the id is passed on.
            var empresasPersonalSeed = gestorBasesSeed.ConPersonal()
                .Select(x =>
                {
                    var cfgInfo = catalogoEmpresas.Cached.FirstOrDefault(n =>
                        n.Db.Equals(x.Db, StringComparison.OrdinalIgnoreCase));
                    return (EmpresaId: x.Db,
                            Display: cfgInfo?.Nombre,
                            Rfc: cfgInfo?.Rfc);
                })
                .ToList();
            // Pool entries without a DbName are dropped, and DbName becomes the company id. The
            // pool list and the staff list go to Sembrar in a single call.
            centroEmpresas.Sembrar(
                bridgeRegistry.GetAll()
                    .Where(e => !string.IsNullOrWhiteSpace(e.DbName))
                    .Select(e => (EmpresaId: e.DbName!, Display: e.DisplayName, Rfc: (string?)e.Rfc)),
                empresasPersonalSeed);
        }
        catch (Exception ex)
        {
            // Any seeding error is only a warning, so startup continues to migrations.
            app.Logger.LogWarning(ex, "[STARTUP] Sembrado maestra error");
        }
    }

    /// <summary>
    /// Confirma que la BD maestra configurada existe; si no la encuentra, detiene el arranque.
    /// </summary>
    private static async Task VerificarBaseMaestraAsync(IConfiguration config, string conexionSql)
    {
        // Defaults to id 1 when Maestra:Id is missing.
        var idMaestra = config.GetValue<long>("Maestra:Id", 1L);
        using var cn = new SqlConnection(conexionSql);
        await cn.OpenAsync();

        var esMaestra = await EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.SinComercialAsync(cn);
        if (esMaestra)
            Console.WriteLine("[MAESTRA] La BD conectada es la propia maestra.");

        // When the connected database is itself the master, no lookup by id is made and the name
        // is shown as "local"; otherwise a null name means the id was not found.
        var nombre = esMaestra
            ? "local"
            : await EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.NombreEmpresaAsync(cn, idMaestra);

        if (nombre == null)
        {
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine($"[MAESTRA] No se encontro la base maestra con id {idMaestra}.");
            Console.WriteLine("[MAESTRA] Revise la configuracion antes de continuar.");
            Console.ResetColor();
            // This throw leaves IsSetupMode true and, through ArrancarAsync or the retry loop,
            // keeps the setup wizard active.
            throw new InvalidOperationException(ReglasArranque.EmpresaContableInexistente(idMaestra));
        }

        Console.ForegroundColor = ConsoleColor.Cyan;
        Console.WriteLine($"[MAESTRA] Base maestra: {nombre} (id {idMaestra}).");
        Console.ResetColor();
    }

    /// <summary>
    /// Comprueba la licencia y publica el estado que pinta la cabecera y el menu.
    /// </summary>
    private static void ValidarLicenciaArranque(IServiceProvider sp, AppStateService appState)
    {
        var licenseService = sp.GetRequiredService<ILicenseService>();
        // The async validation is waited on synchronously, so the caller blocks until it finishes.
        var estado = licenseService.ValidateLicenseAsync().GetAwaiter().GetResult();

        Console.ForegroundColor = ConsoleColor.Cyan;
        // The HWID is printed whatever the validation result.
        Console.WriteLine($"[LICENCIA] HWID local: {estado.HWID}");
        if (estado.IsValid)
        {
            Console.ForegroundColor = ConsoleColor.Green;
            if (estado.IsTrial)
            {
                Console.WriteLine(
                    $"[LICENCIA] Modo TRIAL — quedan {estado.DaysLeft} días y {estado.HoursLeft} h.");
            }
            else
            {
                Console.WriteLine(
                    $"[LICENCIA] Validada — plan {estado.Plan}, caduca el {estado.ExpiresAt:yyyy-MM-dd}, " +
                    $"quedan {estado.DaysLeft} días y {estado.HoursLeft} h.");
            }
        }
        else
        {
            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine($"[LICENCIA] Sin licencia válida — {estado.Message}");
        }

        // Taken from BloqueaPortal rather than IsValid, so whether the portal is blocked and
        // whether the licence is valid are tracked separately.
        appState.IsLicenseInvalid = estado.BloqueaPortal;

        var mensajeLicencia = ReglasArranque.MensajeLicencia(estado.IsValid, estado.NecesitaRegistro, estado.Message);
        // A null message leaves any earlier LicenseMessage in place instead of clearing it.
        if (mensajeLicencia != null)
            appState.LicenseMessage = mensajeLicencia;
        Console.ResetColor();
    }
}
