/*
 * Restarts a separate Windows service by name on a thread-pool thread. It stops the service if it
 * is running or starting, starts it if it is stopped, and waits a bounded time for it to run.
 * Every result or failure is logged, and nothing is thrown to the caller.
 */
using System.ServiceProcess;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Adaptador Windows de <c>IAgenteSdkControlador</c>.
/// <para>
/// El agente SDK es un servicio Windows PROPIO (no dentro del portal: el puente
/// interno del SDK vive en el mismo proceso que la carga de facturas del ERP). Las
/// operaciones contra el SCM se hacen aquí.
/// </para>
/// </summary>
public static class AgenteSdkServicio
{
    public const string NombreServicio = "EnlaceComercialPro_SDK";

    /// <summary>Detiene el servicio si está corriendo o arrancando y lo vuelve a iniciar.</summary>
    public static Task ReiniciarAsync(ILogger log)
    {
        // ServiceController calls block, sometimes for up to a minute, so they run on a
        // thread-pool thread.
        return Task.Run(() =>
        {
            var estadoLeido = false;
            try
            {
                using var servicio = new ServiceController(NombreServicio);
                // Reading Status throws InvalidOperationException when the service cannot be
                // reached, which the first catch reports as not installed.
                var estado = servicio.Status;
                estadoLeido = true;
                if (estado is ServiceControllerStatus.StartPending or ServiceControllerStatus.Running)
                {
                    servicio.Stop();
                    // If the service is not stopped after 30 seconds, WaitForStatus throws a
                    // timeout exception. The general catch logs it, and no start is attempted.
                    servicio.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
                }

                // Status is cached by the controller, so it must be refreshed to see the state
                // after the stop.
                servicio.Refresh();
                // A service still in StopPending is not started here. The wait below then just
                // runs out.
                if (servicio.Status == ServiceControllerStatus.Stopped)
                {
                    servicio.Start();
                }

                // A timeout waiting for Running is swallowed, so the next log line reports
                // whatever state the service actually reached.
                try
                {
                    servicio.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(60));
                }
                catch
                {
                }

                servicio.Refresh();
                log.LogInformation("Agente SDK reiniciado; estado actual: {Estado}", servicio.Status);
            }
            catch (InvalidOperationException) when (!estadoLeido)
            {
                log.LogInformation("El servicio {Servicio} no está instalado", NombreServicio);
            }
            catch (Exception ex)
            {
                log.LogError(ex, "No se pudo reiniciar el servicio {Servicio}", NombreServicio);
            }
        });
    }
}
