/*
 * Writes one row of the portal's audit log (ECP_LogAuditoria): who, what, the detail and from
 * which address, stamped with the server's time.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Services;

public static class Auditoria
{
    public static Task RegistrarAsync(IDbConnection db, string? usuario, string accion, string detalle, string? ip)
        => db.ExecuteAsync(
            "INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) VALUES (GETDATE(), @usuario, @accion, @detalle, @ip)",
            new { usuario = usuario ?? "sistema", accion, detalle, ip });
}
