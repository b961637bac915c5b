using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Reads one "section:key" value of the program's settings (written from its caller); "" when unset.</summary>
public sealed class ConfigIniReader
{
    private readonly IConfiguration _config;

    public ConfigIniReader(IConfiguration config) => _config = config;

    public string Obtener(string seccion, string clave) => _config[seccion + ":" + clave] ?? "";
}
