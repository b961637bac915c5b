/*
 * Writes audit entries without ever throwing to the caller. This overload builds its own connection
 * from the configured connection string and calls the connection overload (in the .ConciliacionSeguimiento piece) with no
 * transaction. Any failure is logged with the action and order id.
 */
using Microsoft.AspNetCore.Mvc;
using System.Collections.Concurrent;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private async Task AuditarAsync(int idEntrante, string usuario, string accion, string? detalle)
        {
            try
            {
                await using var c = new SqlConnection(_cfg.GetConexionIBC());
                await AuditarAsync(c, idEntrante, accion, detalle, usuario, null);
            }
            catch (Exception ex)
            {
                OC_LOG(_log, ex, "audit_fallo_silencioso", accion, idEntrante);
            }
        }
    }
}
