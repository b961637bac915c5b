/*
 * Registers the installation-wizard endpoints that run before a database exists: testing a
 * connection string, listing HFSQL ODBC driver names from the registry, saving the configuration
 * and reporting startup status. Each setup action first passes the shared SetupNoDisponible gate,
 * which reads the same AppStateService instance that the status endpoint reports. Saving hands the
 * caller-supplied initialisation callback to SetupInstalacionServicio, so installation can go on
 * to start the database-backed application.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Win32;

namespace EnlaceComercialPro.Modulos.Plataforma;

/// <summary>
/// Endpoints de la instalación sin base de datos (wizard). Todos son públicos
/// (AllowAnonymous); fuera del modo setup no están disponibles.
/// </summary>
public static class SetupEndpoints
{
    public static void MapSetupEndpoints(this WebApplication app, Func<string, Task> inicializarConBaseDatos)
    {
        var appState = app.Services.GetRequiredService<AppStateService>();

        // Returns true whenever setup mode is off or the caller is not in the SuperAdmin role, so
        // an action is allowed only when both conditions hold and otherwise answers Forbid.
        bool SetupNoDisponible(HttpContext ctx)
        {
            if (!appState.IsSetupMode)
                return true;
            return !(ctx.User.IsInRole(RoleType.SuperAdmin.ToString()));
        }

        app.MapPost("/api/setup/probar", async (HttpContext ctx, Dictionary<string, string>? data) =>
        {
            if (SetupNoDisponible(ctx)) return Results.Forbid();
            if (data == null) return Results.BadRequest();
            try
            {
                List<object> resultado = (await EnlaceComercialPro.Modulos.Plataforma.Datos.SetupDatos.EmpresasBritevexAsync(
                    data.GetValueOrDefault("ConnectionString") ?? "")).Cast<object>().ToList();
                return Results.Ok(new { success = true, databases = resultado });
            }
            catch (Exception ex)
            {
                // Carriage returns and line feeds in the exception message become spaces, so the
                // JSON message stays on one line; for example "a\r\nb" turns into "a  b".
                return Results.BadRequest(new { success = false, message = ex.Message.Replace("\r", " ").Replace("\n", " ") });
            }
        }).AllowAnonymous();

        app.MapGet("/api/setup/odbc-hfsql", (HttpContext ctx) =>
        {
            if (SetupNoDisponible(ctx))
                return Results.Forbid();

            List<string> drivers = new List<string>();
            try
            {
                // Both 64-bit and 32-bit registry views are read because Windows keeps ODBC driver
                // registrations for each bitness apart, and names from both views are merged into
                // one list.
                RegistryView[] vistas = new[] { RegistryView.Registry64, RegistryView.Registry32 };
                foreach (RegistryView vista in vistas)
                {
                    using RegistryKey baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, vista);
                    using RegistryKey? odbc = baseKey.OpenSubKey(@"SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers");
                    // Only a multi-string value is used; a missing key, a missing value or a value
                    // of another type adds no names for that view.
                    if (odbc?.GetValue("PC SOFT HFSQL ANSI") is string[] nombres)
                        foreach (var n in nombres)
                        {
                            // Surrounding spaces and NUL characters are stripped, and a name
                            // already collected from the other view is skipped regardless of case,
                            // so each driver appears once.
                            var limpio = n.Trim().Trim('\0');
                            if (!drivers.Contains(limpio, StringComparer.OrdinalIgnoreCase)) drivers.Add(limpio);
                        }
                }
            }
            catch { }
            return Results.Ok(new { instancias = drivers });
        }).AllowAnonymous();

        app.MapPost("/api/setup/guardar", async (HttpContext ctx, Dictionary<string, string>? data, IConfiguration config) =>
        {
            if (SetupNoDisponible(ctx))
                return Results.Forbid();
            if (data == null || !data.ContainsKey("ConnectionString"))
                return Results.BadRequest();

            var servicio = new SetupInstalacionServicio(app, appState, inicializarConBaseDatos);
            // When the request Host carries no explicit port, 5555 is passed instead.
            var res = await servicio.InstalarAsync(data, config, ctx.Request.Host.Port ?? 5555);

            // Any result other than 200 from InstalarAsync is returned as 400 carrying the
            // service's body.
            if (res.Estado != 200)
                return Results.BadRequest(res.Cuerpo);

            // The header is added only after a successful installation.
            ctx.Response.Headers["X-EC-Rearrancado"] = "1";

            return Results.Ok(res.Cuerpo);
        }).AllowAnonymous();

        // Estado del arranque + reconexión en background. Público: el error y
        // el correo solo se devuelven a una sesión interna.
        app.MapGet("/api/setup/status", (HttpContext ctx) =>
        {
            // Whether the caller is internal depends on the SuperAdmin role alone; any other
            // caller gets null for the error and the welcome email.
            bool interno = ctx.User.IsInRole(RoleType.SuperAdmin.ToString());
            return Results.Ok(new
            {
                setup = appState.IsSetupMode,
                reconectando = appState.ReconexionEnCurso,
                iniciando = appState.ArranqueSondeando,
                intentos = appState.ReconexionIntentos,
                desde = appState.ReconexionDesde,
                ultimoError = interno ? appState.ReconexionUltimoError : null,
                correoBienvenida = interno ? appState.CorreoBienvenida : null
            });
        }).AllowAnonymous();
    }
}
