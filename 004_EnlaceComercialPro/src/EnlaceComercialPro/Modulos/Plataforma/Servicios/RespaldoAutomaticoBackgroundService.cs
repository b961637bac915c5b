/*
 * The automatic backup as the module's ConfiguracionController drives it: the running
 * ScheduledBackupService's state, its root service provider and its forced run. Written from its
 * callers.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RespaldoAutomaticoBackgroundService
{
    public static bool EnEjecucion => ScheduledBackupService.IsBackingUp;

    /// <summary>El proveedor raíz del servicio de respaldos, para que un respaldo forzado sobreviva a la petición.</summary>
    public static IServiceProvider? ProveedorRaiz { get; internal set; }

    public static Task EjecutarRespaldoAsync(IServiceProvider sp) => ScheduledBackupService.ForceBackupAsync(sp);
}
