/*
 * Written from AccesoRemotoController: the remote-access panel's service, joined to the code that
 * does each step (ReglasAccesoRemoto's rules, CloudflareTunnelDetector, CloudflareHostnameStore for
 * the tunnel's host names, AccesoRemotoDatos for the stored public URL). Installing, removing and
 * restarting the cloudflared Windows service is skipped off Windows. The allowed caller IPs are
 * read from AccesoRemoto:IpsPermitidas (no file of the source names the setting).
 */
using System.Diagnostics;
using System.ServiceProcess;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// cfg supplies the allowed IPs and is passed to CloudflareTunnelDetector. hosts reads and writes
/// the tunnel's custom host names. log records refused IPs and failed cloudflared runs.
/// </summary>
public sealed class AccesoRemotoServicio(IConfiguration cfg, CloudflareHostnameStore hosts, ILogger<AccesoRemotoServicio> log)
{
    /// <summary>
    /// One shared 501 body returned by InstalarAsync, Desinstalar and Reiniciar when the server is
    /// not Windows.
    /// </summary>
    private static readonly object SoloWindows = new { success = false, error = "Solo disponible en un servidor Windows." };

    /// <summary>
    /// Rebuilt on every read from the machine name, so callers that need it twice take a local
    /// copy, as Dominios does.
    /// </summary>
    private List<string> Fijos => ReglasAccesoRemoto.HostsFijos(Environment.MachineName);

    /// <summary>
    /// A missing setting gives an empty list. The IP is accepted only when MotivoIpRechazada
    /// returns null. The proxy flag is true when traeEncabezado reports any one of
    /// ReglasAccesoRemoto.EncabezadosProxy.
    /// </summary>
    public bool IpAutorizada(string? ip, Func<string, bool> traeEncabezado)
    {
        var lista = cfg.GetSection("AccesoRemoto:IpsPermitidas").Get<string[]>() ?? [];
        var motivo = ReglasAccesoRemoto.MotivoIpRechazada(lista, ip, ReglasAccesoRemoto.EncabezadosProxy.Any(traeEncabezado));
        if (motivo != null) log.LogWarning("Acceso remoto: {Motivo} ({Ip})", motivo, ip);
        return motivo == null;
    }

    /// <summary>
    /// The URL comes from the stored value when a connection string is given. If that is empty, it
    /// comes from the forwarded host or the request host, and finally "" if neither works.
    /// </summary>
    public object Estado(string? cs, string? hostReenviado, string host)
    {
        var det = CloudflareTunnelDetector.Detect(cfg);
        var url = string.IsNullOrWhiteSpace(cs) ? "" : AccesoRemotoDatos.LeerUrl(cs, ReglasAccesoRemoto.ClaveUrlTunel(Environment.MachineName));
        if (url.Length == 0) url = ReglasAccesoRemoto.UrlDesdePeticion(hostReenviado, host) ?? "";
        // cloudflared is asked for its version only when the process is running or the service is
        // installed. An unparsed answer gives "".
        var version = det.ProcessRunning || det.ServiceInstalled ? ReglasAccesoRemoto.Version(Ejecutar("--version").salida) ?? "" : "";
        return new { instalado = det.ServiceInstalled, corriendo = det.ProcessRunning, version, url };
    }

    /// <summary>
    /// The token and the optional URL are validated before the Windows check, so bad input gets 400
    /// even on other systems. The URL must be allowed by the fixed hosts plus the stored custom
    /// ones.
    /// </summary>
    public async Task<ResultadoAccesoRemoto> InstalarAsync(CloudflareTokenRequest? req, string? cs)
    {
        var error = ReglasAccesoRemoto.ErrorToken(req?.Token);
        if (error != null) return new(400, new { success = false, error });
        string? url = null;
        if (!string.IsNullOrWhiteSpace(req!.Url))
        {
            (url, error) = ReglasAccesoRemoto.UrlPublica(req.Url, ReglasAccesoRemoto.ListaFinal(Fijos, hosts.ReadHostnames()));
            if (error != null) return new(400, new { success = false, error });
        }
        if (!OperatingSystem.IsWindows()) return new(501, SoloWindows);

        // The token travels to cloudflared as a command-line argument, which is why Ejecutar masks
        // it in its log.
        var (codigo, salida, errores) = Ejecutar("service install " + req.Token);
        // Success is judged by InstalacionOk from the exit code and both outputs, not by the exit
        // code alone.
        if (!ReglasAccesoRemoto.InstalacionOk(codigo, salida, errores))
            return new(500, new { success = false, error = "No se pudo instalar el servicio del túnel.", detalle = errores });
        // The URL is stored only after the install succeeds, and only when both a URL and a
        // connection string are present.
        if (url != null && !string.IsNullOrWhiteSpace(cs))
            await AccesoRemotoDatos.GuardarUrlAsync(cs, ReglasAccesoRemoto.ClaveUrlTunel(Environment.MachineName), url);
        return new(200, new { success = true, mensaje = "Servicio del túnel instalado.", url });
    }

    public ResultadoAccesoRemoto Desinstalar()
    {
        if (!OperatingSystem.IsWindows()) return new(501, SoloWindows);
        // Only exit code 0 counts as success. A missing executable comes back from Ejecutar as -1
        // and yields 500 with the exception message as detalle.
        var (codigo, _, errores) = Ejecutar("service uninstall");
        return codigo == 0
            ? new(200, new { success = true, mensaje = "Servicio del túnel desinstalado." })
            : new(500, new { success = false, error = "No se pudo desinstalar el servicio del túnel.", detalle = errores });
    }

    public ResultadoAccesoRemoto Reiniciar()
    {
        if (!OperatingSystem.IsWindows()) return new(501, SoloWindows);
        // Takes the first service whose name contains "cloudflared" in any letter case. If there
        // is none, the result is 404.
        var servicio = ServiceController.GetServices()
            .FirstOrDefault(s => s.ServiceName.Contains("cloudflared", StringComparison.OrdinalIgnoreCase));
        if (servicio == null) return new(404, new { success = false, error = "El servicio del túnel no está instalado." });
        using (servicio)
        {
            // The service is stopped only when it is not already stopped. WaitForStatus throws
            // System.ServiceProcess.TimeoutException if 30 seconds pass first.
            if (servicio.Status != ServiceControllerStatus.Stopped)
            {
                servicio.Stop();
                servicio.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
            }
            // Start then waits up to 30 seconds for Running. The 200 reply is built only after
            // both waits return.
            servicio.Start();
            servicio.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
        }
        return new(200, new { success = true, mensaje = "Servicio del túnel reiniciado." });
    }

    public object Dominios()
    {
        var fijos = Fijos;
        // The stored host names are joined with commas before Personalizados receives them
        // together with the fixed list.
        return new { fijos, dominios = ReglasAccesoRemoto.Personalizados(string.Join(',', hosts.ReadHostnames()), fijos) };
    }

    /// <summary>
    /// A null list gives 400. Clasificar splits the names into valid ones and rejected ones
    /// (soloAmail). The public URL is checked against the fixed plus valid names, but only the
    /// valid ones are written. The URL is echoed back, not stored.
    /// </summary>
    public ResultadoAccesoRemoto GuardarDominios(DominiosRequest? req, string? usuario)
    {
        if (req?.Dominios == null) return new(400, new { success = false, error = ReglasAccesoRemoto.MsgDominiosRequeridos });
        var (validos, soloAmail) = ReglasAccesoRemoto.Clasificar(req.Dominios);
        var final = ReglasAccesoRemoto.ListaFinal(Fijos, validos);
        string? url = null;
        if (!string.IsNullOrWhiteSpace(req.PublicBaseUrl))
        {
            string? error;
            (url, error) = ReglasAccesoRemoto.UrlPublica(req.PublicBaseUrl, final);
            if (error != null) return new(400, new { success = false, error });
        }
        // A missing user name is recorded as "web". A failed write returns 500 with the store's
        // error.
        var r = hosts.WriteHostnames(validos, usuario ?? "web");
        if (!r.Ok) return new(500, new { success = false, error = r.Error });
        return new(200, new { success = true, dominios = r.Hostnames, rechazados = soloAmail, url });
    }

    /// <summary>Runs cloudflared with the given arguments; a missing executable gives code -1.</summary>
    private (int codigo, string salida, string errores) Ejecutar(string argumentos)
    {
        try
        {
            // stdout is read to the end before stderr. The wait then allows at most 60 seconds for
            // the process to exit.
            using var p = Process.Start(new ProcessStartInfo("cloudflared", argumentos)
            {
                RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false, CreateNoWindow = true,
            })!;
            var salida = p.StandardOutput.ReadToEnd();
            var errores = p.StandardError.ReadToEnd();
            p.WaitForExit(60_000);
            // A process still running after 60 seconds reports code -1 with whatever output was
            // read.
            return (p.HasExited ? p.ExitCode : -1, salida, errores);
        }
        catch (Exception ex)
        {
            // For "service install" only the verb is logged, so the token that follows it never
            // reaches the log.
            log.LogWarning(ex, "cloudflared {Argumentos}", argumentos.StartsWith("service install") ? "service install" : argumentos);
            return (-1, "", ex.Message);
        }
    }
}
