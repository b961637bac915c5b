/*
 * Helpers of the PO inbox's mailbox screens, monitor and notices that their callers name and that
 * stood nowhere, written from those calls as joins to the classes that hold each step:
 * BuzonOCCorreoDatos (settings and messages), BuzonCorreoReglas (validation and same-destination
 * rule), BuzonOCCorreoMonitor.ProbarAsync (IMAP test), BuzonOCAvisosDatos (notice recipients).
 */
using System.Data;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public static class BuzonOCCorreoConfigRepository
{
    public static Task<bool> EsquemaListoAsync(IDbConnection c) => BuzonOCCorreoDatos.ListoAsync(c);
    public static Task<(BuzonCorreoConfig Config, string? Password)> ObtenerAsync(IDbConnection c) => BuzonOCCorreoDatos.LeerAsync(c);
    public static Task<List<BuzonCorreoMensaje>> ListarMensajesAsync(IDbConnection c) => BuzonOCCorreoDatos.UltimosMensajesAsync(c);
    public static Task GuardarAsync(IDbConnection c, BuzonCorreoGuardarReq q, string usuario) => BuzonOCCorreoDatos.GuardarAsync(c, q, usuario);
    public static string? ValidarConfiguracionActiva(BuzonCorreoConfig q) => BuzonCorreoReglas.Validar(q);
    public static bool MismoServidor(BuzonCorreoConfig guardada, BuzonCorreoConfig nueva) => BuzonCorreoReglas.MismoDestino(guardada, nueva);
    /// <summary>La contraseña guardada pasó por clave_sql, cuyo contenido no está en la fuente: no se descifra ("").</summary>
    public static string DescifrarPasswordGuardada(string cifrada) => clave_sql.AplicarALN(cifrada, clave_sql.Llave);
    public static Task<(bool ok, string detalle)> ProbarConexionAsync(BuzonCorreoConfig cfg, string password, CancellationToken ct) =>
        BuzonOCCorreoMonitor.ProbarAsync(cfg, password, ct);
}

internal static class ServicioIMAPComun
{
    /// <summary>Nombre de archivo seguro: sin ruta ni caracteres de control o reservados, a lo más 150.</summary>
    public static string SanitizarNombre(string nombre)
    {
        var n = Path.GetFileName((nombre ?? "").Replace('\\', '/'));
        n = new string(n.Where(ch => !char.IsControl(ch) && !Path.GetInvalidFileNameChars().Contains(ch) && ch is not ('<' or '>' or ':' or '"' or '|' or '?' or '*')).ToArray()).Trim();
        return n.Length > 150 ? n[..150] : n;
    }
}

/// <summary>Destinatarios de los avisos del buzón (BuzonOCAvisosDatos).</summary>
internal static class BuzonCorreoRepository
{
    public static Task<bool> ObtenerCentroIdAsync(IDbConnection c) => BuzonOCAvisosDatos.HayMapeoAsync(c);
}

internal static class BuzonCorreoScopeQuery
{
    public static Task<IEnumerable<string>> CoreoUsuariosAdminActivosAsync(IDbConnection c, bool hayMapeo, string empresaId) =>
        BuzonOCAvisosDatos.DestinatariosAsync(c, hayMapeo, empresaId);
}

internal static class AvisosTipos
{
    public const string Sistema = "SISTEMA";
    public const int MaxDestinatarios = 50;
    public const int MaxTitulo = 200;
    public const int MaxCuerpo = 1000;
}

/// <summary>Catálogos SAT del desglose CFDI que se captura al facturar una OC.</summary>
public static class CatalogosCfdi
{
    internal static readonly Regex UsoRe = new("^(G0[1-3]|I0[1-8]|D(0[1-9]|10)|S01|CP01|CN01)$", RegexOptions.Compiled, TimeSpan.FromSeconds(1));
    private static readonly Regex FormaRe = new("^(0[1-68]|1[2-578]|2[3-9]|3[01]|99)$", RegexOptions.Compiled, TimeSpan.FromSeconds(1));

    /// <summary>null si los tres valores son válidos; si no, el mensaje del primero que falla.</summary>
    public static string? Validar(string? metodo, string? forma, string? uso)
    {
        var m = (metodo ?? "").Trim().ToUpperInvariant();
        if (m != "PUE" && m != "PPD") return "Método de pago inválido (PUE o PPD).";
        if (!FormaRe.IsMatch((forma ?? "").Trim())) return "Forma de pago inválida (catálogo SAT).";
        if (!UsoRe.IsMatch((uso ?? "").Trim().ToUpperInvariant())) return "Uso de CFDI inválido (catálogo SAT).";
        if (m == "PPD" && (forma ?? "").Trim() != "99") return "Con método PPD la forma de pago debe ser 99 (por definir).";
        return null;
    }
}
