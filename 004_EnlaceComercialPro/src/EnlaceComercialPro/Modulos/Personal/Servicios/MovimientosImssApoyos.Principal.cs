/*
 * Names in other namespaces the main file of the IMSS movements controller (MovimientosImssController.cs)
 * calls, written from that caller: the audit of its actions (the HR Bitacora), the check that a receipt is
 * already kept (ArchivoImss.RutaAcuse), the SUA file path stored in the module settings, one connection for
 * the SUA procedure, the SUA of the current month, the company's employer registration for the SUA
 * workers list, and the "control" connection, which is the company database where the module settings
 * (INT_CONFIG) live. The files log (LogArchivoService) and the load-type catalogue are not in the source:
 * compile-only, they store nothing.
 */
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Administracion.Servicios;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public static class PersonalConexionControl
    {
        extension(IPersonalConnectionAccessor cs)
        {
            /// <summary>La base de la empresa, donde están los ajustes del módulo (INT_CONFIG).</summary>
            public string ControlConnectionString => cs.GetConexionIBC();
        }
    }

    public static class AppAuditoriaService
    {
        public static async Task RegistrarAsync(string connectionString, string usuario, string? ip, string modulo, string accion, object datos)
        {
            await using var db = new SqlConnection(connectionString);
            await Bitacora.RegistrarAsync(db, usuario, modulo + "." + accion, JsonSerializer.Serialize(datos), ip, null);
        }
    }

    /// <summary>Registro de archivos cargados: su tabla no está en el código fuente (solo para compilar; no guarda nada).</summary>
    public static class LogArchivoService
    {
        public static Task RegistrarAsync(int idTipoCarga, long lote, string nombre, string extension, byte[] contenido, string usuario, string? ip) =>
            Task.CompletedTask;
    }

    public sealed record NominaProveedor(int IdEmpresa, string Nombre, string Db, int Ejercicio, string? ConfigJson)
        : NominaEmpresa(IdEmpresa, Nombre, Db, Ejercicio);

    public static class NominaProveedorService
    {
        /// <summary>La empresa de la conexión con su registro patronal del SUA (ajuste sua.DispmagRegistroPatronal).</summary>
        public static async Task<List<NominaProveedor>> ListarActivosPorEmpresaAsync(string connectionString)
        {
            await using var db = new SqlConnection(connectionString);
            var nombre = await db.ExecuteScalarAsync<string>("SELECT DB_NAME()") ?? "";
            var cfg = await NominaEmpresaModuloConfigService.ObtenerAsync(connectionString, Administracion.ModuleKeys.Sua);
            var rp = cfg?.TryGetBlob("DispmagRegistroPatronal") is { } b ? Encoding.UTF8.GetString(b) : "";
            return new List<NominaProveedor>
            {
                new(0, nombre, nombre, 0, JsonSerializer.Serialize(new { sua = new { registroPatronal = rp } }))
            };
        }
    }
}

namespace EnlaceComercialPro.Modulos.Administracion
{
    public static class TipoCarga
    {
        /// <summary>Clave del tipo de carga de los acuses DISPMAG: no está en el código fuente (solo para compilar).</summary>
        public const string DispmagAcuse = "";
    }
}

namespace EnlaceComercialPro.Modulos.Facturacion
{
    public static class CambioAltaBajaModuleController
    {
        public const string RutaKey = "DispmagRuta";

        /// <summary>La ruta guardada (texto UTF-8), sin espacios en los extremos; null si no hay.</summary>
        public static string? LeerRutaSegura(byte[]? valor) =>
            valor is { Length: > 0 } && Encoding.UTF8.GetString(valor).Trim() is { Length: > 0 } r ? r : null;
    }

    public static class CfdiServicio
    {
        /// <summary>Abre una sola conexión para el trabajo dado y la cierra al terminar.</summary>
        public static async Task ConConexionUnicaAsync(string connectionString, Func<SqlConnection, Task> trabajo)
        {
            await using var cn = new SqlConnection(connectionString);
            await cn.OpenAsync();
            await trabajo(cn);
        }
    }
}

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    public static class AcuseImssService
    {
        /// <summary>True si el archivo de ese lote ya tiene su acuse guardado.</summary>
        public static async Task<bool> YaExisteAsync(SqlConnection db, string tipoCarga, long lote, string archivo) =>
            await db.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM ArchivoImss
                WHERE Nombre = @archivo AND LoteIdse = @lote AND RutaAcuse IS NOT NULL", new { archivo, lote }) > 0;
    }

    public sealed record SuaLineaActiva(string RegistroPatronal, string Nss);

    public sealed record SuaActivo(string NombreArchivo, List<SuaLineaActiva> Lineas);

    public static class SuaParserService
    {
        /// <summary>El .sua configurado si es del mes en curso (fecha de modificación), con un renglón por asegurado; null si no.</summary>
        public static async Task<SuaActivo?> LeerActivoAsync(string connectionString)
        {
            var (ok, _, sua) = await MovimientosImssService.LeerSuaAsync(connectionString, NullLogger.Instance);
            var hoy = DateTime.Today;
            if (!ok || sua is null || sua.ArchivoModificado.Year != hoy.Year || sua.ArchivoModificado.Month != hoy.Month) return null;
            await using var db = new SqlConnection(connectionString);
            var ruta = Path.Combine(await MovimientosImssService.RutaSuaAsync(db), "SUA.MDB");
            return new SuaActivo(ruta, sua.Asegurados.Select(a => new SuaLineaActiva(sua.RegistroPatronal, a.Nss)).ToList());
        }
    }
}
