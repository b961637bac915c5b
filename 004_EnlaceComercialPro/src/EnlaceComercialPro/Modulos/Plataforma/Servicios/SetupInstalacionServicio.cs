/*
 * Runs the first-run installation and answers with a status code and a JSON-ready body.
 * InstalarAsync validates the wizard fields, then creates or tests the business database and the
 * master database. It runs the master script, seeds the administrator and rewrites the appsettings
 * pointers. It then marks the shared AppStateService as out of setup mode with the license flagged
 * invalid. ProgramarPostInstalacion then runs the deferred seed in the background. It either sends
 * the welcome mail or parks it in AppStateService, depending on whether the license flag is still
 * set by then.
 */
using System.Text.Json.Nodes;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Instalación delegada del wizard de setup de primera ejecución: prepara las bases
/// de datos, siembra el administrador, actualiza los apuntadores de appsettings y
/// programa el seed diferido y el correo de bienvenida.
/// </summary>
public sealed class SetupInstalacionServicio
{
    private readonly WebApplication _app;
    private readonly AppStateService _estado;
    private readonly Func<string, Task> _inicializarConBaseDatos;

    public SetupInstalacionServicio(
        WebApplication app,
        AppStateService estado,
        Func<string, Task> inicializarConBaseDatos)
    {
        _app = app;
        _estado = estado;
        _inicializarConBaseDatos = inicializarConBaseDatos;
    }

    /// <summary>
    /// Returns 400 for validation, connection or unexpected failures and 200 once the administrator
    /// step has been attempted. A missing "modo" key throws before the try block.
    /// </summary>
    public async Task<Resultado> InstalarAsync(
        Dictionary<string, string> data, IConfiguration config, int puerto)
    {
        var esBorrador      = data["modo"] == "borrador";
        var nombre          = (data.GetValueOrDefault("nombreEmpresa") ?? "").Trim();
        var emailBienvenida = (data.GetValueOrDefault("emailBienvenida") ?? "").Trim();
        var cp              = SetupWizardService.NormalizarCodigoPostal(data.GetValueOrDefault("cp"));
        var emailRespaldo   = data.GetValueOrDefault("emailRespaldo") ?? "";
        var errSetup = SetupWizardService.ValidarCampos(nombre, emailBienvenida, cp);
        // Checks run in a fixed order and stop at the first error: fields first, then the backup
        // address, then the payment intent. When Valido fails, its out value becomes the error
        // message.
        if (errSetup is null
            && !Emailv.Valido(emailRespaldo, out var emailNorm))
        {
            errSetup = emailNorm;
        }
        else if (errSetup is null
                 && data.TryGetValue("intencionPago", out var intencionPago)
                 && SetupWizardService.IntencionPagoReclamaCorreoBienvenida(intencionPago, emailRespaldo))
        {
            errSetup = "La intención de pago con correo de bienvenida requiere «También quiero configurar mi licencia».";
        }
        if (errSetup is not null)
            return new Resultado(400, new { success = false, message = errSetup });

        // Draft mode blanks "modo", so the connection string below is built with an empty mode,
        // and the master database name stays empty.
        if (esBorrador) data["modo"] = "";
        var adminEstado = "";
        var logger = _app.Logger;

        try
        {
            var cadena = SetupWizardService.ConstruirCadenaConexion(data, data["modo"]);
            var maestra = esBorrador ? "" : SetupWizardService.ResolverBaseMaestra(config, cadena);
            var cadenaMaestra = esBorrador ? cadena : SetupWizardService.ConstruirCadenaConexion(data, maestra);
            // Draft mode skips database creation, so the log list starts empty and only the
            // connection probe fills it.
            var logs = esBorrador ? new List<string>() : DatabaseProvisioningService.CrearBaseSiFalta(cadena, logger);
            logs.AddRange(SetupWizardService.ProbarConexionSetup(cadena));

            // Registering the master connection and migrating the schema happen only outside draft
            // mode, and only when creation and the first probe logged no errors.
            if (!esBorrador && !SetupWizardService.HayErrores(logs))
            {
                DatabaseProvisioningService.Instancia.Registrar(cadenaMaestra);
                logs.AddRange(DatabaseProvisioningService.MigrarEsquema(cadena, maestra, logger).Select(l => "   " + l));
                if (!string.IsNullOrWhiteSpace(cadenaMaestra))
                    logs.AddRange(SetupWizardService.ProbarConexionSetup(cadenaMaestra));
            }

            if (SetupWizardService.HayErrores(logs))
                return new Resultado(400, new
                {
                    success = false,
                    message = SetupWizardService.MensajeFallo(logs, SetupWizardService.DescribirServidor(data), esBorrador),
                    logs,
                });

            // A failed master script does not stop the installation. Its error is only added to
            // the logs.
            var (scriptOk, lotes, scriptError) = DatabaseProvisioningService.EjecutarScriptMaestra(cadenaMaestra, maestra, logs.Add);
            logs.Add(!scriptOk
                ? "🗄️ Script de la base maestra: " + scriptError
                : $"🗄️ Script de la base maestra: {lotes} lotes aplicados");

            // Outside draft mode the schema migration runs again, now after the master script has
            // been applied.
            if (!esBorrador)
                logs.AddRange(DatabaseProvisioningService.MigrarEsquema(cadena, maestra, logger).Select(l => "   " + l));

            try
            {
                // If seeding throws, adminEstado stays empty. The welcome mail is then never
                // scheduled, and the installation still continues.
                adminEstado = await SetupWizardService.SembrarAdminAsync(cadena, nombre, emailBienvenida, cp, emailRespaldo);
                logs.Add(SetupWizardService.DescribirEstadoAdmin(adminEstado));
            }
            catch (Exception exSeed)
            {
                logger.LogWarning(exSeed, "Instalador: no se pudo crear el administrador");
                logs.Add("⚠️ Aviso: no se pudo crear el administrador.");
            }

            await ActualizarApuntadoresAsync(cadena, maestra);

            if (!esBorrador)
                logs.Add(await BridgeProbe.ConectarAsync(cadena, _app.Services.GetRequiredService<BridgePoolRegistry>(), logger, null));

            // These flags are set before the background task starts. Because IsLicenseInvalid is
            // true here, the task normally parks the welcome mail instead of sending it at once.
            _estado.IsLicenseInvalid = true;
            _estado.IsSetupMode = false;
            logs.Add("🗄️ Migraciones de estructura y datos en cuanto levante el sistema.");

            // Only a freshly created administrator, reported as "Creado", gets a welcome mail.
            var enviarBienvenida = adminEstado == "Creado";
            _estado.CorreoBienvenida = enviarBienvenida ? "Enviando" : null;
            if (enviarBienvenida)
                logs.Add("📧 Correo de bienvenida para " + emailBienvenida + " en cola.");

            ProgramarPostInstalacion(cadena, enviarBienvenida, nombre, emailBienvenida, Environment.MachineName, puerto);

            return new Resultado(200, new
            {
                success = true,
                logs,
                adminUsuario = "admin",
                adminEstado,
                adminEmail = enviarBienvenida ? emailBienvenida : null,
            });
        }
        catch (Exception ex)
        {
            return new Resultado(400, new { success = false, message = "Error interno en instalación delegada: " + ex.Message });
        }
    }

    /// <summary>
    /// Failures are not thrown. They go to ExplicarFallo, so a failed settings write does not fail
    /// the installation.
    /// </summary>
    private static async Task ActualizarApuntadoresAsync(string finalConn, string maestra)
    {
        try
        {
            // The lock is held by the using declaration until the method exits, so the
            // read-modify-write of the settings file is not interleaved with other holders of
            // AppSettingsLock.
            using var bloqueo = await AppSettingsLock.AdquirirAsync(5000);
            var p = LicensingService.ResolveAppSettingsPath();
            // A missing settings file starts from an empty object, and any missing sections are
            // created before they are assigned.
            var root = File.Exists(p) ? JsonNode.Parse(await File.ReadAllTextAsync(p))!.AsObject() : new JsonObject();
            root["ConnectionStrings"] ??= new JsonObject();
            root["ConnectionStrings"]!["DBCommercialOne"] = SetupWizardService.NormalizarCadenaConexion(finalConn);
            root["SqlServer"] ??= new JsonObject();
            // Both master pointers receive the same name. In draft mode that name is empty.
            root["SqlServer"]!["EnlaceComercialProDB"] = maestra;
            root["SqlServer"]!["EnlaceComercialProDB_New"] = maestra;
            await LicensingService.EscribirAppsettingsMismaCarpetaAsync(p, root.ToString());
        }
        catch (Exception ex)
        {
            LicensingService.ExplicarFallo($"No se pudieron actualizar los apuntadores del sistema: {ex.Message}");
        }
    }

    private void ProgramarPostInstalacion(string conn, bool enviarBienvenida, string nombre,
        string email, string equipo, int puerto)
    {
        // The fields are copied into locals that the background lambda captures.
        var app = _app;
        var estado = _estado;
        var inicializar = _inicializarConBaseDatos;

        // The task is fire-and-forget: the caller's response does not wait for it, and seed
        // exceptions are only logged.
        _ = Task.Run(async () =>
        {
            await Task.Delay(TimeSpan.FromSeconds(2));
            try
            {
                await inicializar(conn);
                app.Logger.LogInformation("Seed del admin y catalogos demo ejecutados tras instalacion del setup");
            }
            catch (Exception ex)
            {
                app.Logger.LogWarning(ex, "Seed diferido tras instalacion fallo; el proximo arranque reintenta");
            }

            if (enviarBienvenida)
            {
                // The license flag is read when the seed finishes. While it is still set, the send
                // is stored as a callback in BienvenidaPendiente and the status becomes
                // "Pendiente".
                if (estado.IsLicenseInvalid)
                {
                    estado.BienvenidaPendiente = () =>
                        EnviarCorreoBienvenidaSystemAsync(nombre, email, equipo, puerto);
                    estado.CorreoBienvenida = "Pendiente";
                }
                else
                    await EnviarCorreoBienvenidaSystemAsync(nombre, email, equipo, puerto);
            }
            await app.Logger.FlushAsync();
        });
    }

    /// <summary>
    /// Returns true only when an ISystemMailRelay is registered and its EnviarCorreoAsync returns
    /// true. Exceptions are logged and count as not sent.
    /// </summary>
    private async Task<bool> EnviarCorreoBienvenidaSystemAsync(string nombre, string email, string equipo, int puerto)
    {
        var enviado = false;
        try
        {
            using var scope = _app.Services.CreateScope();
            var relay = scope.ServiceProvider.GetService<ISystemMailRelay>();
            if (relay != null)
            {
                var (asunto, texto, html) = SystemMailTemplate.Welcome(nombre, equipo, puerto);
                enviado = await relay.EnviarCorreoAsync(email, asunto, texto, html);
            }
        }
        catch (Exception ex)
        {
            _app.Logger.LogWarning(ex, "Correo de bienvenida por el relay del sistema no se pudo encolar");
        }
        // The final status is written whatever happened, either "Programado" or "No disponible".
        // This overwrites "Enviando" or "Pendiente".
        _estado.CorreoBienvenida = enviado ? "Programado" : "No disponible";
        _app.Logger.LogInformation("Setup bienvenida system-mail: {Estado}", _estado.CorreoBienvenida);
        return enviado;
    }

    /// <summary>
    /// Estado carries the HTTP-style code (200 or 400), and Cuerpo carries the anonymous response
    /// object.
    /// </summary>
    public sealed record Resultado(int Estado, object Cuerpo);
}
