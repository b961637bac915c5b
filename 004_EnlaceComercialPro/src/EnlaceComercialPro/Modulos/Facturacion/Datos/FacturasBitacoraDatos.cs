/*
 * Writes one audit row per action to the invoicing log.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

// Datos de facturacionBitacora.
public static class FacturasBitacoraDatos
{
    /// <summary>
    /// Dapper sends null user, detail or ip values as SQL NULL.
    /// </summary>
    public static Task AuditarAsync(IDbConnection db, string? usuario, string accion, string? detalle, string? ip) =>
        db.ExecuteAsync(@"INSERT INTO facturacionBitacora (Usuario, Accion, Detalle, IP)
                          VALUES (@usuario,@accion,@detalle,@ip)",
            new { usuario, accion, detalle, ip });
}
