/*
 * Answers two questions about a request to the bridge. The first is whether it came straight from
 * the local machine, which needs both a loopback remote address and none of the listed forwarding
 * headers. The second is whether two SQL Server data-source strings name the same instance. The
 * comparison splits each string into server, instance and port with extraerInstancia, and
 * servidorEsLocal treats every spelling of the local machine as one server. EsInstanciaConocida
 * applies the comparison to a list, and all methods are stateless.
 */
using System.Net;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Helpers compartidos de la petición de entrada al Puente. Agrupa:
/// (1) la detección de petición LOCAL/DIRECTA (loopback sin cabeceras de reenvío), y
/// (2) la comparación de la instancia SQL declarada contra la conocida, tolerando las
///     distintas formas de escribir la dirección del servidor.
/// </summary>
public static class PeticionLocal
{
    /// <summary>
    /// True si <paramref name="ctx"/> es una petición DIRECTA al Puente: la IP remota es
    /// loopback Y no lleva NINGUNA cabecera de reenvío (X-Pod-Release, X-Pod-Engine,
    /// X-Pod-Enlace, X-Pod-NormativaUnica, X-Forwarded-Host, X-Forwarded-For). Un túnel o
    /// reverse-proxy en la máquina del usuario inyecta estas cabeceras aun llegando con
    /// origen loopback, por eso no basta la IP de origen.
    /// </summary>
    public static bool EsDirecta(HttpContext ctx)
    {
        var ip = ctx.Connection.RemoteIpAddress;
        // A null remote address counts as not direct.
        if (ip is null || !IPAddress.IsLoopback(ip))
        {
            return false;
        }
        var headers = ctx.Request.Headers;
        // Any one of these headers being present is enough, even with an empty value, and header
        // names match regardless of case.
        return !headers.ContainsKey("X-Pod-Release")
            && !headers.ContainsKey("X-Pod-Engine")
            && !headers.ContainsKey("X-Pod-Enlace")
            && !headers.ContainsKey("X-Forwarded-Host")
            && !headers.ContainsKey("X-Pod-NormativaUnica")
            && !headers.ContainsKey("X-Forwarded-For");
    }

    /// <summary>
    /// True si las dos cadenas declaran la misma instancia SQL (servidor, instancia y puerto).
    /// </summary>
    public static bool MismaInstanciaSql(string? a, string? b)
    {
        if (string.IsNullOrWhiteSpace(a) || string.IsNullOrWhiteSpace(b)) return false;
        a = a.Trim();
        b = b.Trim();
        // Identical strings match before the multi-host check, so two equal failover strings still
        // count as the same instance.
        if (string.Equals(a, b, StringComparison.OrdinalIgnoreCase)) return true;
        // Conjuntos multi-huésped cuentan como diferentes.
        if (contieneHostsMultiples(a) || contieneHostsMultiples(b)) return false;
        var extraerNombreInstancia = extraerInstancia(a);
        var extraerNombreInstancia2 = extraerInstancia(b);
        // For example, "localhost\SQLEXPRESS,1433" and ".\sqlexpress,1433" give local servers,
        // equal instances ignoring case and equal ports "1433", so the result is true; "srv"
        // against "srv,1433" is false because an omitted port is not treated as a default.
        return (string.Equals(extraerNombreInstancia.Servidor, extraerNombreInstancia2.Servidor, StringComparison.OrdinalIgnoreCase)
                || (servidorEsLocal(extraerNombreInstancia.Servidor) && servidorEsLocal(extraerNombreInstancia2.Servidor)))
            && string.Equals(extraerNombreInstancia.Instancia, extraerNombreInstancia2.Instancia, StringComparison.OrdinalIgnoreCase)
            && string.Equals(extraerNombreInstancia.Puerto, extraerNombreInstancia2.Puerto, StringComparison.Ordinal);
    }

    /// <summary>
    /// True si el DataSource declarado coincide con alguna de las instancias conocidas.
    /// Instancia nula/vacía -> no se considera conocida.
    /// </summary>
    public static bool EsInstanciaConocida(string? dataSource, IEnumerable<string?> conocidas)
    {
        if (string.IsNullOrWhiteSpace(dataSource)) return false;
        // A null or blank known entry never matches, because MismaInstanciaSql rejects blanks on
        // either side.
        return conocidas.Any(c => MismaInstanciaSql(dataSource, c));
    }

    private static bool contieneHostsMultiples(string s)
    {
        // The "Failover" prefix test is case-sensitive, while the Data Source test ignores case.
        return s.StartsWith("Failover") || Regex.IsMatch(s, ";Data Source=", RegexOptions.IgnoreCase);
    }

    private static (string Servidor, string Instancia, string Puerto) extraerInstancia(string ds)
    {
        // El sufijo tras la última coma es el puerto.
        var puerto = "";
        var ultimaComa = ds.LastIndexOf(',');
        // A comma at index 0 is not taken as a port separator.
        if (ultimaComa > 0)
        {
            puerto = ds[(ultimaComa + 1)..].Trim();
            ds = ds[..ultimaComa];
        }
        // Lo que sigue al primer backslash es el nombre de instancia.
        var servidor = ds;
        var instancia = "";
        var idx = ds.IndexOf('\\');
        if (idx >= 0)
        {
            servidor = ds[..idx];
            instancia = ds[(idx + 1)..];
        }
        // A "tcp" port with no instance name collapses to an empty port; for example, "srv\inst,
        // 1433" yields ("srv", "inst", "1433").
        return (servidor.Trim(), instancia.Trim(), string.Equals(puerto, "tcp", StringComparison.OrdinalIgnoreCase) && instancia.Length == 0 ? "" : puerto);
    }

    private static bool servidorEsLocal(string host)
    {
        // Trailing dots are removed first, so "." reduces to empty and "localhost." to
        // "localhost", and an empty server counts as local.
        var h = host.Trim().TrimEnd('.');
        if (h.Length == 0) return true;
        if (h.Equals("localhost", StringComparison.OrdinalIgnoreCase)) return true;
        if (h.Equals(".", StringComparison.OrdinalIgnoreCase)) return true;
        if (h.Equals("(local)", StringComparison.OrdinalIgnoreCase)) return true;
        if (h.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase)) return true;
        // Brackets are stripped so that "[::1]" parses as IPv6 loopback; other host names are not
        // resolved.
        return IPAddress.TryParse(h.Trim('[', ']'), out var ip) && IPAddress.IsLoopback(ip);
    }
    // Written from its caller (SqlBootstrapController): null when the request comes straight from
    // this machine, else the title and text of the refusal.
    public static (string titulo, string detalle)? MotivoNoEsEnEstePc(HttpContext ctx) =>
        EsDirecta(ctx)
            ? null
            : ("Solo desde este equipo",
               "Este cambio solo puede hacerse desde el equipo donde corre el servidor, sin túnel ni proxy.");

    // Written from its caller (SqlBootstrapController): the instance the bootstrap works on is the
    // configured one; a different requested instance is refused. Without a configured instance
    // the requested one is used, and with neither there is nothing to work on.
    public static ((string, string)? error, string instancia) ResolverInstanciaSql(
        string? solicitada, string? actual, Func<string?, string?, bool> misma)
    {
        if (string.IsNullOrWhiteSpace(actual))
            return string.IsNullOrWhiteSpace(solicitada)
                ? (("INSTANCIA_REQUERIDA", "Indica la instancia de SQL Server."), "")
                : (null, solicitada.Trim());
        if (string.IsNullOrWhiteSpace(solicitada) || misma(solicitada, actual))
            return (null, actual.Trim());
        return (("INSTANCIA_DISTINTA", $"La instancia solicitada no es la configurada ({actual.Trim()})."), "");
    }
}
