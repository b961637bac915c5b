/*
 * Written from its caller (AccesoInternetServicio.RegistrarAuditAsync): the client of the remote
 * activity log of the licence's control panel. The address of that server is in no file of the
 * source and no setting names it, so an entry can't be sent: LogActividadAsync says so with an
 * exception, which its caller logs as a warning without stopping the operation.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios.Bridge;

public static class BridgeClient
{
    public static Task LogActividadAsync(string licenseKey, string usuario, string accion, string detalle, string? ip)
        => Task.FromException(new InvalidOperationException(
            "No remote activity-log server is configured; the entry " + accion + " was not sent."));
}
