/*
 * Decides what the system status panel shows and whether a request may disconnect the SQL server,
 * using only values the caller passes in. EstadoTablas marks each required table as present or
 * absent. IpDelBridge picks which address to show, and IpVisible hides it from anonymous requests.
 * MotivoNoDesconectar returns one of the message constants below, or null when the request is
 * allowed. The master account it accepts is ReglasSetup.MaestraLimpia, the same one
 * ReglasSqlBootstrap accepts.
 */
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del panel Sistema → Estado (y de la desconexión del SQL desde
/// consola). Sin I/O: todo es decidible y testeable.
/// </summary>
public static partial class ReglasSistemaEstado
{
    /// <summary>Dirección por defecto del EnlaceBridge cuando no hay api-config.json.</summary>
    public const string BridgePorOmision = "http://localhost:5001";

    /// <summary>Texto que la pantalla pública muestra cuando no hay conexión.</summary>
    public const string SinBridge = "Desconectado";

    /// <summary>Tablas que el portal necesita presentes para considerar sana la esquema.</summary>
    public static readonly string[] TablasRequeridas =
    {
        "PortalIntegraciones", "PortalLicenciaClave", "EnlaceLicencia", "PortalBitacora",
        "Usuario", "Roles", "FormularioPermiso", "ConfiguracionSistema",
        "PortalSoporteTicket", "Tienda", "Dispositivo"
    };

    /// <summary>
    /// MotivoNoDesconectar returns this before any role check, so a remote SuperAdmin gets this
    /// message, not the role one.
    /// </summary>
    public const string DesconectarSoloLocal =
        "Por seguridad, la desconexión del servidor SQL solo se permite desde la consola del propio servidor.";

    public const string DesconectarSoloMaestra =
        "Solo un SuperAdmin o la cuenta maestra pueden desconectar el servidor SQL.";

    public const string DesconectarFallo =
        "No se pudo completar la desconexión.";

    public const string DetalleBitacora = "Desconexión del servidor SQL desde la consola del servidor (el portal entra en modo setup).";

    /// <summary>Estado de cada tabla requerida, en orden de presentación.</summary>
    public static List<(string Tabla, bool Existe)> EstadoTablas(IEnumerable<string> existentes)
    {
        // Materialized once, so the input is enumerated a single time rather than once per
        // required table.
        var hay = existentes.ToList();
        // Matching is exact and case-sensitive, so "usuario" does not count as "Usuario". The
        // result follows the order of TablasRequeridas, not of the input, and extra tables are
        // ignored.
        return TablasRequeridas.Select(t => (t, hay.Contains(t))).ToList();
    }

    /// <summary>IP preferida para mostrar: la de la cadena, el servidor y, en último término, la de red.</summary>
    public static string? IpDelBridge(string? dataSource, string? server, string? ip)
        => dataSource ?? server ?? ip;

    /// <summary>
    /// La IP del Bridge solo se expone a las peticiones ya autenticadas; en la
    /// pantalla pública de acceso (anónima) se omite para no revelar infraestructura.
    /// </summary>
    public static string? IpVisible(bool autenticado, string? ipBridge)
        => autenticado ? ipBridge : null;

    /// <summary>
    /// Decide si una petición puede desconectar el SQL. <paramref name="peticionLocal"/>
    /// debe resolverlo la capa de red (loopback de extremo a extremo), no este método.
    /// </summary>
    public static string? MotivoNoDesconectar(bool peticionLocal, bool esSuperAdmin, string? usuario)
    {
        if (!peticionLocal) return DesconectarSoloLocal;
        // Ordinal case-insensitive comparison, so "enlacemaster" also passes; a null usuario never
        // matches.
        if (!esSuperAdmin && !string.Equals(usuario, ReglasSetup.MaestraLimpia, System.StringComparison.OrdinalIgnoreCase))
            return DesconectarSoloMaestra;
        // Null means allowed, so callers must test for null and not for an empty string.
        return null;
    }
}
