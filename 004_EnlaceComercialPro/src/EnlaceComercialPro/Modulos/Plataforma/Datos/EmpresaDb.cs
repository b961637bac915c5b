/*
 * The central database of the portal's users (ECP_Configuracion_*), under the connection name
 * AccountTotpController reads for the same tables. Written from its caller, AccesoAppChofer.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Data;

public static class EmpresaDb
{
    public const string NombreCentral = "EnlaceCentralRalmeTro";

    public static string Central(IConfiguration cfg)
        => cfg.GetConnectionString(NombreCentral) is { Length: > 0 } cs
            ? cs
            : throw new InvalidOperationException("Falta la cadena de conexión " + NombreCentral + ".");
}
