/*
 * Builds the system status answer and handles database disconnection for the web app. EstadoAsync
 * reads the Enlace connection string on each call, decides from the caller's roles whether
 * database details may be shown, probes the bridge over HTTP with a short timeout, then asks
 * SistemaEstadoDatos for server, database, company and table presence. DesconectarAsync asks
 * ReglasSistemaEstado for a refusal, records an audit entry, blanks the connection string in the
 * settings file while holding ArchivoConfiguracion's lock, and switches the shared AppStateService
 * into setup mode. Failures become a status shape or an HTTP code rather than an exception.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Lógica de negocio para el estado del sistema y la desconexión de la base.
// La configuración se lee en el momento de cada petición.
public sealed class SistemaEstadoServicio
{
    private readonly IConfiguration _config;
    private readonly AppStateService _estado;

    public SistemaEstadoServicio(IConfiguration config, AppStateService estado)
    {
        _config = config;
        _estado = estado;
    }

    // Resultado de la lectura del estado: conexión, datos de la base (solo
    // para roles que pueden verlos) y estado del puente.
    public async Task<object> EstadoAsync(HttpContext context)
    {
        string cs = "";
        try
        {
            // A configuration read that throws leaves cs empty, so the caller gets the
            // not-connected answer instead of an error.
            cs = (_config.GetConnectionString("Enlace") ?? "").Trim();
        }
        catch { }

        bool autenticado = context.User?.Identity?.IsAuthenticated ?? false;
        // Only an authenticated Dueno, Admin or Gerente sees server, database and table details;
        // everyone else learns just whether a database is configured.
        bool puedeVerBase = autenticado && (
            context.User!.IsInRole(RolesSistema.Dueno) ||
            context.User.IsInRole(RolesSistema.Admin) ||
            context.User.IsInRole(RolesSistema.Gerente));

        bool bridgeActivo = false;
        string sdkIp = "0.0.0";
        try
        {
            using var http = new HttpClient();
            // The 1.5-second timeout keeps a silent bridge from stalling the status call; a
            // timeout or refused connection leaves bridgeActivo false and sdkIp at its default.
            http.Timeout = TimeSpan.FromMilliseconds(1500);
            string baseAdmin = (_config["ApiControl:BaseUrl"] ?? "http://localhost:5262").TrimEnd('/');
            var respAdmin = await http.GetAsync($"{baseAdmin}/api/empresa/app-manifest", context.RequestAborted);
            if (respAdmin.IsSuccessStatusCode)
            {
                // Any success status from the manifest endpoint marks the bridge as up, even if
                // reading the version below fails.
                bridgeActivo = true;
                try
                {
                    var resp = await http.GetAsync($"{baseAdmin}/api/empresa/app-manifest", context.RequestAborted);
                    if (resp.IsSuccessStatusCode)
                    {
                        var body = JsonNode.Parse(await resp.Content.ReadAsStringAsync());
                        // When ReglasSistemaEstado returns null, sdkIp keeps its previous value.
                        if (body != null) sdkIp = ReglasSistemaEstado.VersionYaPublicada(
                            body["versionCode"]?.ToString(), body["versionName"]?.ToString(), body["notas"]?.ToString(), 25) ?? sdkIp;
                    }
                }
                catch { }
            }
        }
        catch { }

        if (string.IsNullOrEmpty(cs))
            return new { conectado = false, bridgeStatus = bridgeActivo, sdkIp = ReglasSistemaEstado.IpVisible(autenticado, sdkIp) };

        if (!puedeVerBase)
            return new { conectado = true, bridgeStatus = bridgeActivo, sdkIp = ReglasSistemaEstado.IpVisible(autenticado, sdkIp) };

        try
        {
            var estado = await SistemaEstadoDatos.LeerAsync(cs, ReglasSistemaEstado.TablasRequeridas);
            // companyName falls back to the database name when no company is stored, and tablas
            // pairs each required table name with whether it exists.
            return new
            {
                conectado = true,
                serverName = estado.Servidor,
                dbName = estado.Base,
                companyName = estado.Empresa ?? estado.Base,
                tablas = ReglasSistemaEstado.EstadoTablas(estado.TablasExistentes).Select(t => new { nombre = t.Item1, existe = t.Item2 }).ToList(),
                bridgeStatus = bridgeActivo,
                sdkIp,
            };
        }
        catch
        {
            // A failing query lands here and reports conectado false even though a connection
            // string exists.
            return new { conectado = false, bridgeStatus = bridgeActivo, sdkIp = ReglasSistemaEstado.IpVisible(autenticado, sdkIp) };
        }
    }

    // Resultado HTTP que el endpoint de desconexión debe entregar al cliente.
    public sealed record Desconexion(int Estado, object? Cuerpo);

    // Quita la cadena de conexión del archivo de configuración y pone la
    // aplicación en modo de configuración.
    public async Task<Desconexion> DesconectarAsync(HttpContext http)
    {
        // A non-null reason means the request is refused with 403; the rule receives whether the
        // request is local, whether the user is Admin, and the user name.
        string? rechazo = ReglasSistemaEstado.MotivoNoDesconectar(
            OrigenPeticion.EsLocal(http),
            http.User.IsInRole(RolesSistema.Admin),
            http.User.Identity?.Name);
        if (rechazo != null)
            return new Desconexion(403, new { success = false, message = rechazo });

        string cs = (_config.GetConnectionString("Enlace") ?? "").Trim();
        // With nothing configured there is nothing to disconnect, so a 500 with no body is
        // returned.
        if (string.IsNullOrEmpty(cs))
            return new Desconexion(500, null);

        try
        {
            try
            {
                // The audit row is written first, while the connection string still works; a
                // logging failure does not stop the disconnection.
                await SistemaEstadoDatos.RegistrarDesconexionAsync(cs, http.User.Identity?.Name ?? "", "desconectar");
            }
            catch { }

            // The lock keeps concurrent writers of the settings file from overwriting each other's
            // edits; any exception from taking it reaches the outer catch and yields 500.
            using (await ArchivoConfiguracion.BloquearAsync(5000))
            {
                string ruta = ArchivoConfiguracion.Ruta;
                if (File.Exists(ruta))
                {
                    try
                    {
                        JsonObject raiz = JsonNode.Parse(await File.ReadAllTextAsync(ruta, default))!.AsObject();
                        // Only an existing ConnectionStrings section is edited, and Enlace is set
                        // to empty rather than removed. A parse or write error is only logged, and
                        // setup mode and success still follow.
                        if (raiz["ConnectionStrings"] != null)
                            raiz["ConnectionStrings"]!["Enlace"] = "";
                        await File.WriteAllTextAsync(ruta, raiz.ToString());
                    }
                    catch (Exception ex) { Console.WriteLine("Desconectar: " + ex.Message); }
                }

                // Setup mode is set even when no settings file exists.
                _estado.IsSetupMode = true;
                return new Desconexion(200, new { success = true });
            }
        }
        catch (Exception ex)
        {
            Console.WriteLine("Error al desconectar: " + ex?.ToString());
            return new Desconexion(500, new { success = false, message = "No se pudo desconectar." });
        }
    }
}
