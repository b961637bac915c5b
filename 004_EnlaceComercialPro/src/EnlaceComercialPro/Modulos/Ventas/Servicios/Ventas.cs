/*
 * The movement log of the sales module (who did what, from which address), written from its caller
 * PedidosController.ActualizarEstatus over the status data class that holds the same audit entry.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static class Ventas
{
    public static Task<int> InsertarMovimientoRegistroAsync(IDbConnection db, IDbTransaction? tx, string usuario, string descripcion, string ip)
        => PedidosEstatusDatos.AuditoriaBajaBritevexAsync(db, tx, usuario, descripcion, ip);

    /// <summary>The caller's address: the first X-Forwarded-For entry when a proxy set one, else the remote IP.</summary>
    public static string ExtraeIpHost(this HttpContext ctx)
    {
        var reenviada = ctx.Request.Headers["X-Forwarded-For"].ToString();
        if (!string.IsNullOrWhiteSpace(reenviada)) return reenviada.Split(',')[0].Trim();
        return ctx.Connection.RemoteIpAddress?.ToString() ?? "";
    }
}
