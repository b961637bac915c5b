/*
 * Configures the web host in three calls that run before the app is built. ConfigurarHost layers a
 * per-machine JSON file over configuration, merges extra CORS origins and tunnel hostnames into
 * it, stops the process if the listening port is taken, and sets up forwarded-header handling. It
 * returns the listening URL, which ConfigurarServidorWeb turns into a TLS-only HTTPS endpoint on
 * every interface, alongside file logging, persisted protection keys and a 100 MB upload limit.
 * PrepararRaizWeb creates the web root and copies brand files into it. The shared state is the
 * builder's configuration, which the private helpers read and overwrite in order.
 */
using EnlaceSuite;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.AspNetCore.HttpOverrides;
using Microsoft.AspNetCore.Server.Kestrel.Core;
using System.Net.NetworkInformation;
using System.Security.Cryptography.X509Certificates;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Arranque del host Web: configura Kestrel, Servicio de Windows, encabezados reenviados y CORS.
/// El puerto, la raiz web y la configuracion local siguen siendo propios del host.
/// </summary>
public static class HostPortal
{
    /// <summary>Prepara el host para correr como Servicio de Windows y toma los params del portal (tunel + CORS).</summary>
    public static string ConfigurarHost(WebApplicationBuilder builder, string exeDirectory)
    {
        // The local settings file is created, migrated and filled before it is added as a
        // configuration source, so even the first run has a file to load.
        string rutaLocal = EnlaceConstantes.RutaAppSettingsLocal();
        ConfiguracionLocal.CrearSiFalta(rutaLocal);
        ConfiguracionLocal.Migrar(rutaLocal);
        ConfiguracionLocal.ImportarDesde(exeDirectory);

        // Ajustes opcionales por máquina en appsettings.local.json (no vinculado a git).
        builder.Configuration.AddJsonFile(
            rutaLocal,
            optional: true,
            reloadOnChange: true);

        // Leer dominios y CORS de la misma fuente
        HostPortal.ConfigurarCors(builder);
        // Both helpers run after the local JSON source is added, so they see its AllowedHosts and
        // CORS values, and the merged AllowedHosts is what the forwarded-header options read
        // later.
        HostPortal.DetectarTunelCloudflare(builder);

        // Soporte para Servicio de Windows (funciona también en consola)
        builder.Host.UseWindowsService(options => options.ServiceName = "TIMWebServidor");

        // ─── Puerto fijo ────
        // CloudFlare Tunnel lo monta UNA sola vez sobre el puerto elegido.
        // Portal + App comparten el mismo puerto. Si esta ocupado por otra
        // instancia, el host lo detecta en el arranque, alerta y termina.
        string kestrelUrl = builder.Configuration["PuertoEscucha:Url"] ?? ReglasHostPortal.UrlHttpPorDefecto;
        // Returns the URL unchanged when the port is free; when a local TCP listener already holds
        // it, the process exits inside this call and nothing after it runs.
        kestrelUrl = HostPortal.VerificarPuerto(kestrelUrl);
        // Endpoints added explicitly through ConfigureKestrel take precedence over these URLs, so
        // this address applies only when no HTTPS endpoint gets added there.
        builder.WebHost.UseUrls(kestrelUrl);

        // ---  Forwarded headers para Cloudflare Tunnel ---
        builder.Services.Configure<ForwardedHeadersOptions>(options =>
        {
            // Only the client IP, original host and scheme are rewritten, and the headers are
            // honoured only when the immediate sender is one of the loopback proxies listed below.
            options.ForwardedHeaders = ForwardedHeaders.XForwardedFor
                                     | ForwardedHeaders.XForwardedHost
                                     | ForwardedHeaders.XForwardedProto;
            // El bucle local, nada mas. No confiar el mundo entero.
            options.KnownProxies.Add(System.Net.IPAddress.Parse("127.0.0.1"));
            options.KnownProxies.Add(System.Net.IPAddress.IPv6Loopback);
            // Caps how many entries of each forwarded header are processed, counting from the
            // rightmost entry.
            options.ForwardLimit = 2;

            // Dominios autorizados: lista de AllowedHosts.
            List<string> hosts = ReglasHostPortal.HostsReenviados(builder.Configuration["AllowedHosts"]);
            // With an empty list the options' AllowedHosts stays empty, and then any
            // X-Forwarded-Host value is accepted.
            if (hosts.Count > 0)
            {
                options.AllowedHosts = hosts;
            }
        });

        // The caller passes this URL to ConfigurarServidorWeb, so this method must run first.
        return kestrelUrl;
    }

    /// <summary>Configura log a archivo, llaves de Data Protection, subida de logos (100 MB) y el puerto/servidor web: devuelve el puerto HTTPS.</summary>
    public static int ConfigurarServidorWeb(WebApplicationBuilder builder, string kestrelUrl)
    {
        // ─── Log a archivo ─────
        builder.Logging.AddProvider(new FileLoggerProvider());

        // ─── Llaves de Data Protection persistidas en la raíz WEB, protegidas con DPAPI de la máquina ─────
        string raizWeb = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            EnlaceConstantes.CarpetaRaiz,
            EnlaceConstantes.CarpetaWeb);
        // Keys go to a folder under the common application data folder and are encrypted with
        // machine-scope DPAPI, so any account on this machine can read them but another machine
        // cannot. The fixed application name keeps protected payloads independent of the install
        // path.
        var proteccion = builder.Services.AddDataProtection()
            .PersistKeysToFileSystem(new DirectoryInfo(raizWeb))
            .SetApplicationName("EnlaceComercialPro");
        if (OperatingSystem.IsWindows()) proteccion.ProtectKeysWithDpapi(protectToLocalMachine: true);

        // Subida de logos hasta 100 MB
        builder.Services.Configure<FormOptions>(options =>
        {
            // 100 * 1024 * 1024 = 104,857,600 bytes. Kestrel's MaxRequestBodySize below uses the
            // same value, and whichever limit is smaller is the one that rejects.
            options.MultipartBodyLengthLimit = 100 * 1024 * 1024;
        });

        int httpsPort = System.Uri.TryCreate(kestrelUrl, UriKind.Absolute, out var uri) ? uri.Port : ReglasHostPortal.PuertoHttpsPorDefecto;
        builder.WebHost.ConfigureKestrel(serverOptions =>
        {
            // Omits the Server header from every response.
            serverOptions.AddServerHeader = false;
            serverOptions.Limits.MaxRequestBodySize = 100 * 1024 * 1024;
            // The portal certificate's key is protected with DPAPI: off Windows the host serves the plain HTTP URL.
            if (!OperatingSystem.IsWindows()) return;
            try
            {
                // If getting the certificate or adding the endpoint throws, the catch only logs
                // it, no HTTPS endpoint is added, and the method still returns the port.
                var cert = EnlaceComercialPro.Services.Security.HttpsCertManager.GetOrCreateServerCert();
                serverOptions.ListenAnyIP(httpsPort, listenOptions =>
                {
                    listenOptions.UseHttps(cert, httpsOptions =>
                    {
                        // Only TLS 1.2 and 1.3 are negotiated, so clients limited to older
                        // versions fail the handshake.
                        httpsOptions.SslProtocols = System.Security.Authentication.SslProtocols.Tls12 | System.Security.Authentication.SslProtocols.Tls13;
                    });
                    listenOptions.Protocols = HttpProtocols.Http1AndHttp2;
                });
                Console.WriteLine($"[Kestrel] Escuchando en https://0.0.0.0:{httpsPort}");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"[Kestrel ERROR] {ex.Message}. Kestrel NO escuchará HTTPS ({kestrelUrl}).");
            }
        });
        // The port is computed outside the Kestrel callback, so the returned value is the same
        // whether or not the endpoint was added.
        return httpsPort;
    }

    /// <summary>Asegura que la raiz web y su carpeta <c>Mantenimiento</c> existen y copia ahi los archivos de marca
    /// guardados en la carpeta compartida del equipo.</summary>
    public static void PrepararRaizWeb(WebApplicationBuilder builder)
    {
        // The content root is made absolute, so wwwroot is placed beside it regardless of the
        // working directory.
        string baseDir = Path.GetFullPath(builder.Environment.ContentRootPath);

        string webRootPath = Path.Combine(baseDir, "wwwroot");
        string mantenimientoPath = Path.Combine(webRootPath, "Mantenimiento");

        // These folders are created outside the try, so a failure here propagates to the caller.
        if (!Directory.Exists(webRootPath)) Directory.CreateDirectory(webRootPath);
        if (!Directory.Exists(mantenimientoPath)) Directory.CreateDirectory(mantenimientoPath);

        // Archivos de marca desde ProgramData hacia Mantenimiento.
        try
        {
            // Any failure from here on, including creating the shared brand folder, is swallowed,
            // and copying stops at the file that failed.
            string marcaDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), EnlaceConstantes.CarpetaRaiz, EnlaceConstantes.CarpetaMarca);
            if (!Directory.Exists(marcaDir)) Directory.CreateDirectory(marcaDir);
            foreach (var file in ReglasHostPortal.ArchivosMarca)
            {
                string src = Path.Combine(marcaDir, file);
                // Missing sources are skipped and existing targets are overwritten, so each start
                // refreshes the copies. Path.GetFileName drops any folder part, placing every file
                // directly in Mantenimiento.
                if (File.Exists(src)) File.Copy(src, Path.Combine(mantenimientoPath, Path.GetFileName(file)), true);
            }
        }
        catch (Exception) { /* sin permiso de escritura */ }

        // The root is set last so it points at the folder just created, and anything that reads
        // the environment's web root afterwards uses it.
        builder.Environment.WebRootPath = webRootPath;
    }

    /// <summary>Lee de una variable de entorno los origenes del front-end y los suma a la lista CORS del config.</summary>
    private static void ConfigurarCors(WebApplicationBuilder builder)
    {
        // Nothing is written to configuration before the final AddInMemoryCollection, so a failure
        // only gets logged, configuration stays as it was, and startup continues.
        try
        {
            // ── Origenes CORS: front-end separado ──
            string[] cfOrigenes = ReglasHostPortal.HostnamesDeEntorno(Environment.GetEnvironmentVariable(EnlaceVarEntorno.OrigenesFrontend));
            // When the variable yields no origins, the configuration is left untouched.
            if (cfOrigenes.Length > 0)
            {
                var corsSection = builder.Configuration.GetSection(HostConstantes.ClaveCors);
                // Existing origins are read as the array children of the CORS section.
                var origenesCors = corsSection.Exists() ? corsSection.GetChildren().Select(x => x.Value) : Enumerable.Empty<string>();
                // Configured origins come first, then the variable's; blanks and exact,
                // case-sensitive duplicates are dropped. For example, config [a, b] plus variable
                // [b, c] gives a, b, c.
                var originalesList = origenesCors.Concat(cfOrigenes).Where(v => !string.IsNullOrWhiteSpace(v)).Distinct().ToList();
                // Added as a later source, this joined string becomes the value at the CORS key
                // itself, while the array children stay readable under the section.
                builder.Configuration.AddInMemoryCollection(new Dictionary<string, string?>
                {
                    [HostConstantes.ClaveCors] = string.Join(HostConstantes.Separador, originalesList)
                });
                Console.ForegroundColor = ConsoleColor.DarkGray;
                // The first count is the number of entries from the variable, the second the
                // merged total.
                Console.WriteLine($"{HostConstantes.CorsConfiguradoMarca}{cfOrigenes.Length} base(s) con subdominio(s) = {originalesList.Count} raiz(es) permitida(s)");
                Console.ResetColor();
            }
        }
        catch (Exception ex)
        {
            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine($"{HostConstantes.CorsConfiguradoError}{ex.Message}");
            Console.ResetColor();
        }
    }

    /// <summary>Detecta automaticamente el tunel Cloudflare (dominios, TunnelId) y lo fusiona en config.AllowedHosts.</summary>
    private static void DetectarTunelCloudflare(WebApplicationBuilder builder)
    {
        // Any failure in detection or merging is logged, and startup continues.
        try
        {
            var tunnelInfo = CloudflareTunnelDetector.Detect(builder.Configuration);
            var allowedHosts = builder.Configuration["AllowedHosts"];
            var detectados = tunnelInfo.AllHostnames();

            // An empty or missing AllowedHosts is left as it is, so detected hostnames are added
            // only to a list that already exists.
            if (!string.IsNullOrWhiteSpace(allowedHosts))
            {
                var merged = CloudflareTunnelDetector.MergeIntoAllowedHosts(allowedHosts, detectados);
                // The value is written only when the merge changed the string, compared ordinally,
                // so an unchanged value adds no extra source.
                if (!string.Equals(merged, allowedHosts, StringComparison.Ordinal))
                {
                    builder.Configuration.AddInMemoryCollection(new Dictionary<string, string?>
                    {
                        ["AllowedHosts"] = merged
                    });
                }
            }

            if (detectados.Count > 0)
            {
                Console.ForegroundColor = ConsoleColor.DarkGray;
                Console.WriteLine("[Cloudflare] Detectado: " + string.Join(", ", detectados));
                if (!string.IsNullOrEmpty(tunnelInfo.TunnelId))
                    Console.WriteLine($"[Cloudflare] TunnelId: {tunnelInfo.TunnelId}");
                Console.ResetColor();
            }
            else if (tunnelInfo.ProcessRunning || tunnelInfo.ServiceInstalled)
            {
                // This branch is reached when a tunnel process or service exists but yields no
                // hostnames; it only prints guidance.
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine("[Cloudflare] Tunnel corriendo pero no se detectaron hostnames.");
                if (!string.IsNullOrEmpty(tunnelInfo.TunnelId))
                    Console.WriteLine($"[Cloudflare] TunnelId detectado: {tunnelInfo.TunnelId}");
                Console.WriteLine("[Cloudflare] Configura allowedHostnames en el config.yml del tunel o agrega AllowedHosts en appsettings.Local.json");
                Console.ResetColor();
            }
        }
        catch (Exception ex)
        {
            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine($"[Cloudflare] Detector fallo en runtime: {ex.Message}");
            Console.ResetColor();
        }
    }

    /// <summary>Alerta si el puerto configurado ya esta en uso, indica como cambiarlo o cerrar la otra app y termina el proceso.</summary>
    private static string VerificarPuerto(string url)
    {
        // An unparseable URL makes new Uri throw; the catch logs it and returns the URL unchanged,
        // so startup goes on.
        try
        {
            int puerto = new Uri(url).Port;
            bool ocupado = IPGlobalProperties.GetIPGlobalProperties()
                .GetActiveTcpListeners()
                .Any(ep => ep.Port == puerto);
            if (!ocupado)
            {
                return url;
            }
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine($"[PUERTO ALERTA]");
            Console.WriteLine($"[PUERTO ALERTA] El puerto {puerto} ya está en uso por otra aplicación.");
            Console.WriteLine($"[PUERTO ALERTA]");
            Console.WriteLine();
            Console.WriteLine("[PUERTO ALERTA] Confirma que tu dominio está capturado en 'AllowedHosts' (appsettings.Local.json ✓)");
            Console.WriteLine("[PUERTO ALERTA] Cambia el puerto en 'PuertoEscucha:Url' (appsettings.local.json)");
            Console.WriteLine("[PUERTO ALERTA]    - TIM Web: HTTP (ej. http://localhost:5260)");
            Console.WriteLine("[PUERTO ALERTA]    - TIM Escritorio: HTTP/S (ej. https://localhost:7110)");
            Console.WriteLine();
            Console.WriteLine("[PUERTO ALERTA]    - TIM desde Nube: HTTP/S (TIM1.1-b desde Google)");
            Console.WriteLine("[PUERTO ALERTA]    - TIM desde Nube: HTTP/S (EnlaceComercialPro1.1-z desde Public Computing)");
            Console.WriteLine("[PUERTO ALERTA]   O cierra la aplicación que usa ese puerto TCP.");
            Console.WriteLine("[PUERTO ALERTA]");
            Console.ResetColor();
            // Ends the whole process with exit code 2 before the host is built.
            Environment.Exit(2);
            return url;
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[PUERTO ERROR] {ex.Message}");
        }
        return url;
    }
}
