/*
 * Finds the recipients for purchase-order mailbox notices. It first checks whether any client
 * mapping row exists, then lists distinct active, non-empty notification e-mails, limited to
 * clients with an e-mail alias when that check was true.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCAvisosDatos
{
    public static async Task<bool> HayMapeoAsync(IDbConnection c)
    {
        // An empty table gives no scalar, which reads as the default 0, so the result is false.
        return (await c.ExecuteScalarAsync<int>("select top 1 1 from ERPEnlace_OC_MapeoCliente (nolock)")) == 1;
    }

    public static Task<IEnumerable<string>> DestinatariosAsync(IDbConnection c, bool hayMapeo, string empresaId)
    {
        string sql = """
select distinct m.CorreoNotificacion
from ERPEnlace_OC_MapeoCliente m (nolock)
where m.Activo=1 and m.CorreoNotificacion is not null and m.CorreoNotificacion<>''
""" + (hayMapeo
            ? "\n and exists (select 1 from ERPEnlace_OC_ClienteAlias a (nolock) where a.IdentidadCliente=m.IdentidadCliente and a.Origen='Correo')"
            : "");
        return c.QueryAsync<string>(sql, new { emp = empresaId });
    }
}
