using System.Diagnostics;
using System.ServiceProcess;

namespace EnlaceComercialPro.Services;

public static partial class CloudflareTunnelDetector
{
    /// <summary>Marca si corre el proceso cloudflared y si esta instalado su servicio (solo Windows).</summary>
    private static void DetectProcessAndService(DetectionResult r)
    {
        var procesos = Process.GetProcessesByName("cloudflared");
        r.ProcessRunning = procesos.Length > 0;
        foreach (var p in procesos) p.Dispose();
        if (OperatingSystem.IsWindows())
            r.ServiceInstalled = ServiceController.GetServices()
                .Any(s => s.ServiceName.Contains("cloudflared", StringComparison.OrdinalIgnoreCase));
    }
}
