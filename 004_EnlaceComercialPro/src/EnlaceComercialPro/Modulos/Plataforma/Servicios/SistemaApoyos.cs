using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Roles con los que se consulta y opera el estado del sistema.</summary>
public static class RolesSistema
{
    public const string Dueno = "Dueno";
    public const string Admin = "Admin";
    public const string Gerente = "Gerente";
    /// <summary>The role RecetarioController checks as "Mando".</summary>
    public const string MandoAdministrativo = "Mando";
}

/// <summary>Origen de una peticion.</summary>
public static class OrigenPeticion
{
    /// <summary>True si la peticion llega del propio equipo (loopback) o sin direccion remota.</summary>
    public static bool EsLocal(HttpContext http)
    {
        var ip = http.Connection.RemoteIpAddress;
        return ip == null || System.Net.IPAddress.IsLoopback(ip) || ip.Equals(http.Connection.LocalIpAddress);
    }
}

/// <summary>El appsettings.json del portal y su candado de escritura.</summary>
public static class ArchivoConfiguracion
{
    private static readonly SemaphoreSlim Candado = new(1, 1);

    public static string Ruta => Path.Combine(AppContext.BaseDirectory, "appsettings.json");

    public static async Task<IDisposable> BloquearAsync(int milisegundos)
    {
        if (!await Candado.WaitAsync(milisegundos))
            throw new TimeoutException("El archivo de configuracion esta ocupado.");
        return new Liberador();
    }

    private sealed class Liberador : IDisposable
    {
        private int _hecho;
        public void Dispose() { if (Interlocked.Exchange(ref _hecho, 1) == 0) Candado.Release(); }
    }
}

/// <summary>Estado de sesion de cada usuario leido de la base, vigente unos segundos.</summary>
public static class EstadoSesionUsuariosCache
{
    public sealed record Estado(string Permisos, string Rol, bool Activo, string Stamp, DateTime Hasta);

    private static readonly ConcurrentDictionary<int, Estado> Cache = new();
    private static readonly TimeSpan Vigencia = TimeSpan.FromSeconds(30);

    public static Estado? ObtenerSiVigente(int idUsuario) =>
        Cache.TryGetValue(idUsuario, out var e) && e.Hasta > DateTime.UtcNow ? e : null;

    public static void Guardar(int idUsuario, string permisos, string rol, bool activo, string stamp) =>
        Cache[idUsuario] = new Estado(permisos, rol, activo, stamp, DateTime.UtcNow + Vigencia);

    public static void Invalidar(int idUsuario) => Cache.TryRemove(idUsuario, out _);

    public static void Limpiar() => Cache.Clear();
}

/// <summary>Llaves de rol de la pantalla de licencia.</summary>
public static class RolKeys
{
    public const string Administrador = "Administrador";
    public const string SuperAdmin = "SuperAdmin";
    public const string Developer = "Developer";
}

/// <summary>Reglas de acceso y version de la licencia.</summary>
public static class LicenciaReglas
{
    /// <summary>Acceso abierto a la licencia cuando la configuracion lo pide (Licencia:AccesoAbierto, falso por omision).</summary>
    public static bool AccesoAbierto(HttpContext ctx) =>
        ctx.RequestServices.GetService<IConfiguration>()?.GetValue<bool>("Licencia:AccesoAbierto") == true;

    /// <summary>Compile-only (Despacho.ConstanteEntera, selector 2): the licence cache lifetime is not in the source; 0.</summary>
    public const int TtlSegundos = 0;
}

/// <summary>Valores del claim eca_interno.</summary>
public static class IAgente
{
    public static bool APremium(string? valor) =>
        string.Equals(valor, "1", StringComparison.Ordinal) || string.Equals(valor, "true", StringComparison.OrdinalIgnoreCase);

    /// <summary>Valor "automatico" de una opcion: valor oculto cuyo texto no esta en el fuente (compile-only, "").</summary>
    public const string EnAutomatico = "";
}

public static class CuentaPortal
{
    public const string ValorPremium = "0";
}

/// <summary>Rol maestro del portal.</summary>
public static class RolController
{
    public const string RolMaestro = "Maestro";
    public const string RolAdmin = "Admin";
    public const string RolPortal = "Portal";
    public const string RolVisualizador = "Visualizador";
}


/// <summary>Nombre de la institucion guardado en la base maestra.</summary>
public static class LicenciaInstitucion
{
    /// <summary>La cadena dada, apuntada a la base maestra (Maestra por omision).</summary>
    public static string CadenaMaestra(string cadena)
    {
        if (string.IsNullOrWhiteSpace(cadena)) return "";
        var b = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(cadena);
        b.InitialCatalog = EnlaceComercialPro.Services.Maestra.BaseMaestra.Config?["BaseDatosMaestra"] ?? "Maestra";
        return b.ConnectionString;
    }

    public static async Task<string?> LeerDeMaestraAsync(string cadena)
    {
        await using var cn = new Microsoft.Data.SqlClient.SqlConnection(cadena);
        await cn.OpenAsync();
        using var cmd = new Microsoft.Data.SqlClient.SqlCommand(
            "SELECT TOP 1 Nombre FROM dbo.MaestraEmpresas WHERE Estado = @estado AND Nombre IS NOT NULL ORDER BY FechaActivacion", cn);
        cmd.Parameters.AddWithValue("@estado", EnlaceComercialPro.Services.Maestra.EstadoAutoridadEmpresas.Activa);
        return (await cmd.ExecuteScalarAsync()) as string;
    }
}

/// <summary>Claves de configuracion de la aplicacion.</summary>
public static class Constants
{
    public static class ConfigKeys
    {
        public const string AppVersion = "AppVersion";
    }

    /// <summary>Carpetas y archivos de los logotipos, los mismos que LogoAssetService y el logo general usan.</summary>
    public static class FolderNames
    {
        public const string WebRoot = "wwwroot";
        public const string Imagenes = "img";
        public const string LogoLocalFile = "logo_empresa.png";
        public const string DataRoot = "EnlaceComercialPro";
        public const string StorageRoot = "Logos";
        public static string Logos => EnlaceComercialPro.Services.LogoAssetService.CarpetaLogos;
        public static string RutaLogoEmpresa(string empresa) => EnlaceComercialPro.Services.LogoAssetService.RutaLogoSubido(empresa);
    }
}

/// <summary>Empresa de nomina y su base del portal, cuando el equipo las separa.</summary>
public sealed class NominaBasesPortal
{
    public static NominaBasesPortal? Actual { get; set; }

    private readonly Dictionary<string, string> _porEmpresa = new(StringComparer.OrdinalIgnoreCase);

    public NominaBasesPortal(IEnumerable<(string Empresa, string BasePortal)> pares)
    {
        foreach (var (empresa, basePortal) in pares) _porEmpresa[empresa] = basePortal;
    }

    public string? BasePortal(string db) => _porEmpresa.TryGetValue(db, out var b) ? b : null;

    public string? EmpresaDeBasePortal(string? catalogo) =>
        _porEmpresa.FirstOrDefault(p => string.Equals(p.Value, catalogo, StringComparison.OrdinalIgnoreCase)).Key;
}

/// <summary>Dias especiales de nomina ya leidos; se vacia al abrir o cerrar un mantenimiento.</summary>
public static class DiaEspecialCache
{
    private static readonly ConcurrentDictionary<string, object> Dias = new(StringComparer.OrdinalIgnoreCase);

    public static void Limpiar() => Dias.Clear();
}

/// <summary>Cookie de la empresa activa del usuario.</summary>
public static class UsuarioEmpresasStore
{
    public const string CookieEmpresaActiva = "ECP_EmpresaActiva";
}

/// <summary>Opciones de las actualizaciones del portal.</summary>
public static class ActualizacionOpciones
{
    /// <summary>Version que se supone instalada cuando el ensamblado no trae la suya.</summary>
    public const string DefaultInstalada = "1.0.0";
}
