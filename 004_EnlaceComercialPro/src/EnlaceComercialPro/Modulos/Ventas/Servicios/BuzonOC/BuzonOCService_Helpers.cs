/*
 * Writes audit entries without ever throwing to the caller. One overload uses the caller's
 * connection and optional transaction and cuts the user, action and detail to 200, 50 and 4000
 * characters. The other builds its own connection from the configured connection string and calls
 * the first overload with no transaction. Any failure is logged with the action and order id.
 */
using Microsoft.AspNetCore.Mvc;
using System.Collections.Concurrent;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private async Task AuditarAsync(
            SqlConnection c,
            int idEntrante,
            string usuario,
            string accion,
            string? detalle,
            SqlTransaction? tx = null)
        {
            try
            {
                await _repo.AuditarAsync(
                    c,
                    idEntrante,
                    Nn(usuario, 200),
                    Nn(accion, 50),
                    Nn(detalle, 4000),
                    tx);
            }
            catch (Exception ex)
            {
                OC_LOG(_log, ex, "audit_fallo_silencioso", accion, idEntrante);
            }
        }
        private async Task AuditarAsync(int idEntrante, string usuario, string accion, string? detalle)
        {
            try
            {
                await using var c = new SqlConnection(_cfg.GetConexionIBC());
                await AuditarAsync(c, idEntrante, usuario, accion, detalle, null);
            }
            catch (Exception ex)
            {
                OC_LOG(_log, ex, "audit_fallo_silencioso", accion, idEntrante);
            }
        }
    }
}
