/*
 * Written from its registration (AddPlataformaNucleo) and ICloudflareBlockService: the background
 * task that deletes the edge block rules whose ban has run out, through PurgarExpiradasAsync (which
 * does nothing while the Cloudflare token and zone are not configured). The source gives no
 * interval: it runs at start and then every 15 minutes.
 */
namespace EnlaceComercialPro.Services.Seguridad;

public sealed class CloudflareBlockCleanupService(ICloudflareBlockService bloqueos, ILogger<CloudflareBlockCleanupService> log) : BackgroundService
{
    internal static readonly TimeSpan Intervalo = TimeSpan.FromMinutes(15);

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        using var reloj = new PeriodicTimer(Intervalo);
        do
        {
            try
            {
                var borradas = await bloqueos.PurgarExpiradasAsync();
                if (borradas > 0) log.LogInformation("cf-block-cleanup {Borradas}", borradas);
            }
            catch (Exception ex) { log.LogWarning(ex, "cf-block-cleanup"); }
        }
        while (await reloj.WaitForNextTickAsync(stoppingToken));
    }
}
