/*
 * The folder the program runs from, as the face capture reads it from the configuration (written from
 * its caller): the host's content root, which holds wwwroot (HostPortal.PrepararRaizWeb), else the
 * program's folder.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class ConfiguracionDireccion
{
    public static string Direccion(this IConfiguration config) =>
        config[Microsoft.Extensions.Hosting.HostDefaults.ContentRootKey] is { Length: > 0 } raiz ? raiz : AppContext.BaseDirectory;
}
