/*
 * The state of the automatic backup as RespaldosServicio reads it: joined to the running
 * ScheduledBackupService's static state.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RespaldoAutomaticoServicio
{
    public static bool EnCurso => ScheduledBackupService.IsBackingUp;
    public static string UltimoEstado => ScheduledBackupService.LastBackupStatus;
    public static bool UltimoFallo => ScheduledBackupService.LastBackupFailed;
}
