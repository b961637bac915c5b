using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;

namespace EnlaceComercialPro.Tests;

/// <summary>
/// The licence-server stand-in as a process on 127.0.0.1, and the real host as Program.cs builds it,
/// pointed at the stand-in with no connection string.
/// </summary>
internal sealed class PortalHost : IDisposable
{
    private static readonly Lazy<PortalHost> Compartido = new(() => new PortalHost());
    public static PortalHost Instancia => Compartido.Value;

    private readonly Process _licencias;
    public WebApplicationFactory<Program> Fabrica { get; }

    private PortalHost()
    {
        // Views and services that try the (absent) database block a thread until their connect timeout; with the whole
        // suite running beside the host, more worker threads up front keep the host's requests from waiting on the pool.
        ThreadPool.SetMinThreads(64, 64);
        var puerto = PuertoLibre();
        var salida = AppContext.BaseDirectory;
        var configuracion = new DirectoryInfo(salida).Parent!.Name;
        var raiz = Path.GetFullPath(Path.Combine(salida, "../../../../.."));
        var dll = Path.Combine(raiz, "stubs/LicenseServer/bin", configuracion, "net10.0/LicenseServer.dll");
        _licencias = Process.Start(new ProcessStartInfo("dotnet", $"\"{dll}\" {puerto}")
        {
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            UseShellExecute = false,
        })!;
        AppDomain.CurrentDomain.ProcessExit += (_, _) => Dispose();
        _licencias.BeginOutputReadLine();
        _licencias.BeginErrorReadLine();
        EsperarPuerto(puerto);

        Environment.SetEnvironmentVariable("LicenseApi__BaseUrl", $"http://127.0.0.1:{puerto}");
        Environment.SetEnvironmentVariable("PuertoEscucha__Url", $"http://127.0.0.1:{PuertoLibre()}");
        Fabrica = new WebApplicationFactory<Program>()
            .WithWebHostBuilder(b => b.UseContentRoot(AppContext.BaseDirectory));
    }

    private static int PuertoLibre()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        var p = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return p;
    }

    private static void EsperarPuerto(int puerto)
    {
        for (var i = 0; i < 100; i++)
        {
            try { using var c = new TcpClient("127.0.0.1", puerto); return; }
            catch (SocketException) { Thread.Sleep(100); }
        }
        throw new InvalidOperationException("El stand-in de licencias no arrancó.");
    }

    public void Dispose()
    {
        Fabrica.Dispose();
        if (!_licencias.HasExited) _licencias.Kill();
    }
}
