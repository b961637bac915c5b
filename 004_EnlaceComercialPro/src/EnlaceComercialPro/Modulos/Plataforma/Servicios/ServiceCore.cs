namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Nombres de los servicios de Windows del portal y de su vigilante.</summary>
public static class ServiceCore
{
    public const string ServiceName = ReglasHostPortal.NombreServicio;
    public const string WatchdogServiceName = ReglasHostPortal.NombreServicio + "_Watchdog";
}
