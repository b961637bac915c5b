using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Claves de configuracion de las reconexiones del arranque.</summary>
public static class ClavesConfiguracion
{
    public const string ReintentoIntervaloSegundos = "Arranque:ReintentoIntervaloSegundos";
    public const string ReintentoMaxMinutos = "Arranque:ReintentoMaxMinutos";
}

/// <summary>Requisitos de la base que el arranque exige antes de alzar el portal.</summary>
public static class DiagnosticoSql
{
    public static List<string> RequisitosFaltantes(string conexionSql)
    {
        var faltantes = new List<string>();
        using var cn = new SqlConnection(conexionSql);
        cn.Open();
        using var cmd = new SqlCommand("SELECT IS_MEMBER('db_owner')", cn);
        if (Convert.ToInt32(cmd.ExecuteScalar() ?? 0) != 1)
            faltantes.Add("El usuario de la conexion no es db_owner de la base.");
        return faltantes;
    }
}

/// <summary>Migraciones de la base de empresas al arrancar.</summary>
public static class MigradorEmpresas
{
    public static Task MigrarAsync(string conexionSql) =>
        Task.Run(() =>
        {
            foreach (var l in EnlaceComercialPro.Services.EcpSchemaInstaller.Install(conexionSql))
                Console.WriteLine("[MIGRACION] " + l);
        });
}

/// <summary>Avisos del arranque a quien se suscriba.</summary>
public static class EventosArranque
{
    public static event Action? PortalListo;
    public static void NotificarPortalListo() => PortalListo?.Invoke();
}

/// <summary>Reintentos cortos de una operacion.</summary>
public static class Retry
{
    public static T Intentar<T>(Func<T> accion, int intentos = 3)
    {
        for (var i = 1; ; i++)
        {
            try { return accion(); }
            catch when (i < intentos) { Thread.Sleep(200 * i); }
        }
    }
}

/// <summary>Sembrado de perfiles del esquema legado SQL-Users.</summary>
public static class SqlUsersLoginService
{
    /// <summary>No source of registry profiles is in this code: nothing to seed.</summary>
    public static IEnumerable<string> SeedCompanyProfilesFromRegistry(IConfiguration config, ILogger log) => Array.Empty<string>();

    /// <summary>Cuenta las tablas TGA de la base de la empresa (hasta 9).</summary>
    public static int SeedSqlUsersTgaTablesAsync(string connString, IConfiguration config, ILogger log)
    {
        using var cn = new SqlConnection(connString);
        cn.Open();
        using var cmd = new SqlCommand("SELECT COUNT(*) FROM sys.tables WHERE name LIKE @p", cn);
        cmd.Parameters.AddWithValue("@p", "TGA%");
        return Math.Min(Convert.ToInt32(cmd.ExecuteScalar() ?? 0), 9);
    }
}

public static class ConfiguracionArranqueExtensions
{
    /// <summary>Vuelve a leer las fuentes de configuracion, para que lo detectado al arrancar se refleje.</summary>
    public static void PurgarCachePorDeteccion(this IConfiguration config) => (config as IConfigurationRoot)?.Reload();
}
