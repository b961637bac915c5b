/*
 * The lines of AddVentasModule whose classes do not compile yet (BuzonOCService, BuzonOCCorreoMonitor: see the README).
 * This piece stays on the exclusion list until they do; then its lines go back into
 * AddVentasModule and the piece is deleted.
 */
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static partial class VentasServiceCollectionExtensions
{
    static partial void AgregarPendientes(IServiceCollection services)
    {
        services.AddScoped<IBuzonOCService, BuzonOCService>();
        // The hosted service resolves this same singleton, so the background host and any code
        // that injects the monitor share one instance.
        services.AddSingleton<BuzonOCCorreoMonitor>();
        services.AddHostedService(sp => sp.GetRequiredService<BuzonOCCorreoMonitor>());
    }
}
