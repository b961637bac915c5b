/*
 * Reads order header data and the issuing company's legal name over a connection that the caller
 * supplies and owns.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    public static class RemisionPedidoDatos
    {
        /// <summary>
        /// Returns a dynamic row with Folio, Fecha, Atencion and Importe, or null when no order has
        /// that id. Atencion is always an empty string.
        /// </summary>
        public static Task<object> PedidoAsync(IDbConnection db, int id)
        {
            const string sql = @"SELECT E.FolioPedidoCompuesto AS Folio, E.FechaPedido AS Fecha, '' AS Atencion, E.ImporteBruto AS Importe
                                 FROM dbo.PedidosEncabezado E WHERE E.IdPedido=@id;";
            return db.QueryFirstOrDefaultAsync(sql, new { id });
        }

        public static async Task<string?> EmpresaEmisoraAsync(IDbConnection db)
        {
            string? nombre = await db.QueryFirstOrDefaultAsync<string?>("SELECT NombreFiscalEmisor FROM dbo.CFDI_ConfiguracionEmisor WHERE Id=1;");
            if (nombre == null)
            {
                // Falls back to the issuer name on the most recently issued invoice. The result
                // stays null if neither source has a value.
                nombre = await db.QueryFirstOrDefaultAsync<string?>("SELECT TOP 1 RazonSocialEmisor FROM dbo.CFDI_Encabezado WHERE RazonSocialEmisor IS NOT NULL ORDER BY FechaEmision DESC;");
            }
            return nombre;
        }
    }
}
