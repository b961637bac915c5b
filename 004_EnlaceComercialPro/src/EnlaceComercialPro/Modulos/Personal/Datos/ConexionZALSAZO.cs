/*
 * Written from its caller (ExpedientesExportarBritevexController): the audit row of an action on
 * the company database, in the Bitacora table CuentaDatos.AuditarAsync writes (no client address).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal;

internal static class ConexionZALSAZO
{
    public static Task EscribirAuditoriaAsync(SqlConnection db, string usuario, string accion, string detalle) =>
        EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.AuditarAsync(db, usuario, accion, detalle, null);
}
