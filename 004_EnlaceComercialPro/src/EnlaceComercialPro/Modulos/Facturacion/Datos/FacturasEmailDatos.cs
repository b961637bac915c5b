/*
 * Reads the recipient, the invoice data and the active CFDI folder list for emailing an invoice,
 * and writes one audit row per send. Each method runs a single stored statement on the caller's
 * connection.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Lectura de datos para envío de facturas por correo y registro en auditoría.
/// </summary>
public static class FacturasEmailDatos
{
    public static Task<dynamic?> DestinatarioAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(
            ObtenerDestinatarioFacturaEmailSql.PorDocumento,
            new { id = documentId });

    public static Task<dynamic?> FacturaAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(
            ObtenerFacturaParaEmailSql.PorDocumento,
            new { id = documentId });

    public static Task<IEnumerable<string>> CarpetasCfdiAsync(IDbConnection db) =>
        db.QueryAsync<string>(ObtenerCarpetasCfdiFsFacturasSql.Activas);

    public static Task RegistrarEnvioAsync(
        IDbConnection db,
        long documentId,
        string destinatario,
        string usuario,
        string origen,
        bool conOrdenCompra)
    {
        // The arguments map to the short parameter names doc, to, u, o and oc used by the audit
        // insert. The returned task completes when the insert has run and discards the
        // affected-row count.
        var parametros = new
        {
            doc = documentId,
            to = destinatario,
            u = usuario,
            o = origen,
            oc = conOrdenCompra,
        };
        return db.ExecuteAsync(RegistrarEnvioFacturaEmailSql.InsertAuditoria, parametros);
    }
}
