/*
 * Writes one security-log row for an admin action (ActualizacionesController). Written from its
 * caller; the row goes through the module's own security-log insert, CuentaTotpDatos.AuditarAsync.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro;

public static class RutasAuth
{
    public static Task RegistrarBitacoraAsync(SqlConnection db, string? usuario, string accion, string detalle, string? ip) =>
        EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaTotpDatos.AuditarAsync(db, usuario ?? "", accion, detalle, ip ?? "");
}
