/*
 * Pure rules behind the customer price-list screen: choosing the admin or customer Razor view from
 * the role, normalising the requested action, and preparing audit-log fields (user, client id, IP)
 * cut to their column caps. It also copies the resolved price into each row. Callers pass in the
 * role, claim, addresses and rows; nothing here touches the database or HTTP.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Reglas puras de Lista Precios Clientes, sin acceso a BD/HTTP.
/// </summary>
public static class ReglasListaPrecios
{
    public const string VistaAdmin = "~/Modulos/Ventas/Views/ListaPreciosAdmin.cshtml";
    public const string VistaCliente = "~/Modulos/Ventas/Views/ListaPreciosCliente.cshtml";
    public const string MsgAccion = "Acción no válida.";
    public const string MsgError = "Error interno del servidor.";

    // Columna del precio general.
    public const string ColumnaGeneral = "General";

    // Topes de usuario e IP en la bitácora.
    public const int MaxUsuario = 100;
    public const int MaxIp = 50;

    // Roles con panel admin.
    private static readonly HashSet<string> AsAdmin = new(global::System.StringComparer.OrdinalIgnoreCase)
        { "ADMIN", "LISTAPRECIOSADMIN", "VENTASADMIN" };

    /// <summary>
    /// The match ignores case, and a null role is looked up as an empty string, so it is never
    /// admin.
    /// </summary>
    public static bool EsRolAdmin(string rol) => AsAdmin.Contains(rol ?? "");

    // Vista a renderizar según el rol (panel admin vs cliente).
    public static string Vista(string rol) =>
        EsRolAdmin(rol) ? VistaAdmin : VistaCliente;

    // Valida/normaliza la acción AVISAR/CAMBIOS; null ⇒ 400 "Acción no válida.".
    public static string? Accion(string? pedida)
    {
        var a = (pedida ?? "").Trim().ToUpperInvariant();
        // CORREO is accepted as an alias, so " correo " normalises to "AVISAR"; any value other
        // than the two actions returns null.
        if (a == "CORREO") a = "AVISAR";
        bool ok = a == "AVISAR" || a == "CAMBIOS";
        return ok ? a : null;
    }

    // Usuario de bitácora truncado a 100.
    public static string Usuario(string? nombre)
    {
        var u = nombre ?? "";
        return u.Length > MaxUsuario ? u[..MaxUsuario] : u;
    }

    // Cliente de la bitácora: admin ⇒ id del pedido (0 si null); no admin ⇒ claim int (0 si inválido).
    public static int ClienteBitacora(bool esAdmin, int? pedido, string? claimClienteId) =>
        esAdmin ? (pedido ?? 0) : (int.TryParse(claimClienteId, out var c) ? c : 0);

    // IP del cliente: la reenviada sólo si la conexión viene de loopback y es parseable;
    // si no, la remota (o "local"); truncada a 50.
    public static string IpCliente(global::System.Net.IPAddress? par, string? cfConnectingIp)
    {
        // The forwarded address is considered only when the direct peer is loopback; from any
        // other peer it is ignored.
        var ip = par != null && global::System.Net.IPAddress.IsLoopback(par)
            ? (cfConnectingIp ?? "").Trim() : "";
        // An empty or unparseable forwarded value falls back to the peer's own address, or to
        // "local" when there is no peer.
        if (string.IsNullOrEmpty(ip) || !global::System.Net.IPAddress.TryParse(ip, out _))
            ip = par?.ToString() ?? "local";
        return ip.Length > MaxIp ? ip[..MaxIp] : ip;
    }

    // Copia el precio resuelto a la columna de precio y, si se indica, a la del cliente.
    public static void AplicarPrecioCliente(IEnumerable<IDictionary<string, object?>> filas, string? columnaCliente)
    {
        foreach (var f in filas)
        {
            // The General column wins unless it holds null; in that case the row keeps its
            // existing Precio, which is then also copied to the client column.
            var pr = f[ColumnaGeneral] ?? f["Precio"];
            f["Precio"] = pr;
            if (columnaCliente is not null) f[columnaCliente] = pr;
        }
    }
}
