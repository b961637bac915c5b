/*
 * Writes one row of the audit log on the caller's connection, optionally inside its transaction,
 * all values as parameters. The table is ECP_LogAuditoria, which FiscalContable's DDL creates in
 * each accounting database beside ExpedienteFiscal, with the columns the source's own SQL writes
 * there (AccountController). Written from its caller (ExpedienteFiscalDatos).
 */
using System.Data;
using Dapper;

namespace SynoBex.Modulos.Contabilidad.Datos;

public static class BitacoraDatos
{
    public static Task EscribirAsync(IDbConnection con, string? usuario, string accion, string detalle, string? ip, IDbTransaction? trx)
        => con.ExecuteAsync(
            "INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) VALUES (GETDATE(), @usuario, @accion, @detalle, @ip)",
            new { usuario, accion, detalle, ip }, trx);
}
