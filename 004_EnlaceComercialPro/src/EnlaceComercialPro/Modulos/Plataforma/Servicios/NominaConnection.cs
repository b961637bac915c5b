// EnlaceComercialPro/Modulos/Plataforma/Servicios/NominaConnection.cs

using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Empresa con base de nómina.</summary>
public record NominaEmpresa(int IdEmpresa, string Nombre, string Db, int Ejercicio)
{
    public string Rfc { get; init; } = "";
}

/// <summary>
/// Resolución de la cadena de conexión para cada base de nómina. Si la base está en ventana de
/// mantenimiento, la conexión no se entrega y se lanza <see cref="NominaEnMantenimientoException"/>.
/// </summary>
public class NominaConnection
{
    private readonly IConfiguration _cfg;
    private readonly string _generalesDb;
    public string GeneralesDb => _generalesDb;

    public NominaConnection(IConfiguration cfg)
    {
        _cfg = cfg;
        // Defaults to "GeneralesNomina" when Nomina:BaseGenerales is not configured.
        _generalesDb = cfg["Nomina:BaseGenerales"] ?? "GeneralesNomina";
    }

    private string BaseTemplate()
    {
        // A dedicated Nomina connection string wins when it is non-blank. Otherwise the shared
        // ConnStringSql is used, and an empty string if neither exists.
        var configurada = _cfg["ConnectionStrings:Nomina"] ?? "";
        if (string.IsNullOrWhiteSpace(configurada))
            return _cfg["ConnectionStrings:ConnStringSql"] ?? "";
        return configurada;
    }

    /// <summary>Hay conexión dedicada para nómina → pool propio.</summary>
    public bool UsaConexionDedicada =>
        !string.IsNullOrWhiteSpace(_cfg["ConnectionStrings:Nomina"]);

    /// <summary>
    /// Same as Portal, so it also throws during maintenance.
    /// </summary>
    public string For(string db) => Portal(db);

    /// <summary>T_Nomina_* de la empresa (pestaña PORTAL).</summary>
    public string Portal(string db)
    {
        // The check uses the requested name, not the portal base it maps to. The connection then
        // goes to the mapped portal base, or to db itself when there is no mapping.
        if (NominaMantenimiento.Activo(db))
            throw new NominaEnMantenimientoException(db);
        return Conexion(BasePortalDe(db) ?? db);
    }

    /// <summary>Tablas BriteVex (pestaña EN MOVIMIENTO).</summary>
    /// <param name="aunEnMantenimiento">Entrega la conexión aunque la base esté en ventana de mantenimiento.</param>
    public string Britevex(string db, bool aunEnMantenimiento = false)
    {
        // Callers that pass aunEnMantenimiento skip the check and can reach the base while its
        // window is open.
        if (!aunEnMantenimiento && NominaMantenimiento.Activo(db))
            throw new NominaEnMantenimientoException(db);
        return Conexion(db);
    }

    /// <summary>Cualquier BD de la instancia.</summary>
    public string Servidor(string catalogo = "master") => Conexion(catalogo);

    /// <summary>Forgets what this process remembers of the base (its schema check), so the next use looks again.</summary>
    public static void Olvidar(string db) => PersonalSchema.Olvidar(db);

    public static string BasePortalDe(string db)
    {
        // Returns null for a blank name, and also when NominaBasesPortal.Actual is not set.
        if (string.IsNullOrWhiteSpace(db)) return null;
        return NominaBasesPortal.Actual?.BasePortal(db);
    }

    /// <summary>
    /// Reverse lookup. Without a mapping it returns the catalog name unchanged, or an empty string
    /// for null.
    /// </summary>
    public static string EmpresaDeCatalogo(string catalogo) =>
        NominaBasesPortal.Actual?.EmpresaDeBasePortal(catalogo) ?? catalogo ?? "";

    private string Conexion(string catalogo)
    {
        // Each call builds a fresh string from the template and keeps its other settings, the
        // server-certificate setting among them. It overrides the catalog and sets a 15-second
        // connect timeout.
        var builder = new SqlConnectionStringBuilder(BaseTemplate())
        {
            InitialCatalog = catalogo,
            ConnectTimeout = 15,
        };
        if (string.IsNullOrWhiteSpace(builder.ApplicationName)
            || builder.ApplicationName.StartsWith("", StringComparison.OrdinalIgnoreCase)
            || builder.ApplicationName.StartsWith("", StringComparison.OrdinalIgnoreCase))
            builder.ApplicationName = NominaMantenimiento.AppName;
        return builder.ConnectionString;
    }

    /// <summary>
    /// No maintenance check applies to the general-settings base.
    /// </summary>
    public string GeneralesConnectionString => Conexion(GeneralesDb);
}
