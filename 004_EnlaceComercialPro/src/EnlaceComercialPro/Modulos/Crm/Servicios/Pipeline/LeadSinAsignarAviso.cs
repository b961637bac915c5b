/*
 * Notifies every active user assigned to a lead's company that a new unassigned lead has arrived.
 * When the caller gives no company code, it is read from the lead's own row. Recipients are then
 * read over a second connection, including users assigned to companies linked to that code. One
 * notification is started per distinct login, and every failure is swallowed so the caller never
 * sees an exception.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public static class LeadSinAsignarAviso
{
    public static async Task NotificarAsync(ICrmDbContext db, INotificacionesService notif,
        int idProspecto, string nombre, string empresa, string origen, string mensaje, string? empresaOrigen = null)
    {
        // Without a notification service or a positive lead id there is nothing to send, so the
        // call returns quietly.
        if (notif is null || idProspecto <= 0) return;
        try
        {
            if (string.IsNullOrWhiteSpace(empresaOrigen))
            {
                try
                {
                    using var con = db.OpenConnection();
                    var r = await con.QueryFirstOrDefaultAsync<object>(
                        "SELECT CodigoEmpresa, Campana, Foro FROM dbo.Prospecto WHERE IdProspecto=@Id",
                        new { Id = idProspecto });
                    // The row comes back as a Dapper dynamic row, so the code is read through its
                    // dictionary view and kept only when it is neither null nor DBNull.
                    if (r is IDictionary<string, object?> d && d.TryGetValue("CodigoEmpresa", out var ce) && ce is not null && ce != DBNull.Value)
                        empresaOrigen = ce.ToString();
                }
                catch { /* ignorar */ }
            }
            var empresaNorm = string.IsNullOrWhiteSpace(empresaOrigen) ? null : empresaOrigen.Trim();
            // Long messages are cut to 500 characters plus an ellipsis, so a 620-character message
            // becomes 503 characters.
            if (mensaje != null && mensaje.Length > 500) mensaje = mensaje[..500] + "...";
            using var econ = db.OpenEcpConnection();
            var destinatarios = await econ.QueryAsync<string>(@"
                SELECT DISTINCT UserLogin
                FROM dbo.CrmAsignacionUsuario
                WHERE Activo=1
                  AND ( EmpresaCodigo = @EmpresaNorm
                        OR EmpresaCodigo IN (SELECT CRMclinom FROM dbo.CTEfactura WHERE CRMCli = @EmpresaNorm) );",
                new { EmpresaNorm = empresaNorm });
            // Logins are deduplicated again ignoring case, so "ana" and "ANA" receive a single
            // notice.
            var lista = destinatarios.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            // Sends are started without being awaited, so the method can return before they
            // finish.
            foreach (var loginOwner in lista)
                _ = notif.EnviarAsync(loginOwner,
                    "Nuevo lead sin asignar",
                    $"Ha entrado el lead: {nombre}",
                    $"Empresa: {(string.IsNullOrWhiteSpace(empresa)?"-":empresa)} · Origen: {origen}{(string.IsNullOrWhiteSpace(mensaje)?"":$" · Mensaje: {mensaje}")}",
                    "crm", "ver_crm", "plan", entidadId: idProspecto);
        }
        catch { /* ignorar */ }
    }
}
