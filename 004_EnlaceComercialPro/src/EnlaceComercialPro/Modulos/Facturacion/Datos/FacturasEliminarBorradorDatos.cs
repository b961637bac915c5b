using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Datos para eliminar borradores de facturas.
/// </summary>
public static class FacturasEliminarBorradorDatos
{
    /// <summary>
    /// Obtiene el folio de la factura.
    /// </summary>
    public static Task<string?> FolioAsync(IDbConnection db, long documentId) =>
        db.ExecuteScalarAsync<string?>(
            ObtenerFolioFacturaSql.PorDocumento,
            new { id = documentId });
}
