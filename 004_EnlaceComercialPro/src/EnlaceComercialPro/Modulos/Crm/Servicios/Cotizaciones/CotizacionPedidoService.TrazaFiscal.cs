/*
 * Reports a quotation's fiscal trace as a TrazaFiscalDto. It first reads the linked sales order
 * and its company from the current connection. It then opens that company's database to find the
 * order's invoice row, the latest payment record and the invoice's stamp UUID. Each stage that
 * finds nothing returns early or keeps the status set by the stage before, so Estado moves from
 * SinPedido to SinFactura, then to FacturaBorrador or FacturaSinTimbrar, and finally to
 * FacturaEnviada. Errors in the second stage are logged and reported in Error instead of being
 * thrown.
 */
using System;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    public partial class CotizacionPedidoService : ICotizacionPedidoService
    {
        public async Task<TrazaFiscalDto> GetTrazaFiscalAsync(int idCotizacion)
        {
            var dto = new TrazaFiscalDto();

            int? idPedido = null;
            string? empresaPedido = null;

            using (var tcs = _crm.OpenConnection())
            {
                try
                {
                    var rowCot = await tcs.QueryFirstOrDefaultAsync<dynamic>(SqlCotPedido, new { id = idCotizacion });
                    if (rowCot != null)
                    {
                        // IdPedido may come back as a database null, and Convert.ToInt32 accepts
                        // whatever numeric type the column has.
                        idPedido = rowCot.IdPedido == null ? null : Convert.ToInt32(rowCot.IdPedido);
                        empresaPedido = (string?)rowCot.EmpresaPedido;
                    }
                }
                catch (SqlException)
                {
                    // If the first query raises a SqlException, this fallback query yields only
                    // the order id, so empresaPedido stays null and the second stage calls
                    // GetConnectionStringFor with null.
                    idPedido = await tcs.QueryFirstOrDefaultAsync<int?>(SqlInvoice, new { id = idCotizacion });
                }
            }

            dto.EmpresaPedido = empresaPedido;

            // A null, zero or negative id all count as having no order.
            if (idPedido is null or <= 0)
            {
                dto.Estado = "SinPedido";
                dto.EstadoTexto = "Aún no hay pedido vinculado a esta cotización.";
                return dto;
            }

            dto.TienePedido = true;
            dto.IdPedido = idPedido;
            // This default status for an existing order is what the caller gets when no invoice
            // row turns up and the early return below is taken.
            dto.Estado = "SinFactura";
            dto.EstadoTexto = "Pedido de venta; falta factura (documento) vinculada.";

            try
            {
                // This connection targets the order's company database, not the one opened through
                // _context.
                using var tc = new SqlConnection(_company.GetConnectionStringFor(empresaPedido));
                var rowFc = await tc.QueryFirstOrDefaultAsync<dynamic>(SqlFilaFactura, new { id = idPedido });
                if (rowFc == null)
                {
                    return dto;
                }

                long? cobroId = rowFc.DocumentId == null ? null : Convert.ToInt64(rowFc.DocumentId);
                long? borradorId = rowFc.DocumentIdBorrador == null ? null : Convert.ToInt64(rowFc.DocumentIdBorrador);
                // A positive DocumentId is checked before the draft id; when neither is positive,
                // the status stays SinFactura.
                if (cobroId is > 0)
                {
                    long doc = cobroId.Value;
                    dto.DocumentIdFactura = doc;
                    try
                    {
                        const string sqlCobro = @"
SELECT TOP (1) Estado, InitPoint
FROM dbo.Cobros WITH (NOLOCK)
WHERE DocumentId = @doc
ORDER BY Id DESC;";
                        // ORDER BY Id DESC picks the most recent payment row for the document.
                        var rowCobro = await tc.QueryFirstOrDefaultAsync<dynamic>(sqlCobro, new { doc });
                        if (rowCobro != null)
                        {
                            dto.CobroEstado = (string?)rowCobro.Estado;
                            dto.CobroInitPoint = (string?)rowCobro.InitPoint;
                        }
                    }
                    catch
                    {
                        // compatibilidad
                    }

                    const string sqlTabla = @"
SELECT TOP (1) Valor
FROM dbo.Parametros WITH (NOLOCK)
WHERE Clave = 'TablaFacturas';";
                    // The invoice table name is read from Parametros and falls back to "Facturas"
                    // when there is no row or the value is null; doubling each "]" keeps the name
                    // inside the bracketed identifier.
                    var tabla = await tc.QueryFirstOrDefaultAsync<string>(sqlTabla) ?? "Facturas";
                    var sqlDoc = "SELECT TOP (1) Folio, Fecha, Total, Uuid FROM dbo.[" + tabla.Replace("]", "]]") + "] WITH (NOLOCK) WHERE DocumentId = @doc;";
                    var rowDoc = await tc.QueryFirstOrDefaultAsync<dynamic>(sqlDoc, new { doc });
                    if (rowDoc != null)
                    {
                        dto.Folio = (string?)rowDoc.Folio;
                        dto.Fecha = (DateTime?)rowDoc.Fecha;
                        dto.Total = (decimal?)rowDoc.Total;
                        // A UUID of only whitespace counts as missing: for example "  " trims to
                        // empty and yields FacturaSinTimbrar.
                        var uuid = ((string?)rowDoc.Uuid ?? "").Trim();
                        if (uuid.Length > 0)
                        {
                            dto.Uuid = uuid;
                            dto.Estado = "FacturaEnviada";
                            dto.EstadoTexto = "Documento vinculado: CFDI timbrado con un UUID válido (campo mostrado arriba).";
                        }
                        else
                        {
                            dto.Estado = "FacturaSinTimbrar";
                            dto.EstadoTexto = "Documento vinculado, pero aún sin UUID de timbrado.";
                        }
                    }
                    else
                    {
                        dto.Estado = "FacturaSinTimbrar";
                        dto.EstadoTexto = "Documento vinculado, pero no se encontró en la tabla de facturas.";
                    }
                }
                else if (borradorId is > 0)
                {
                    dto.Estado = "FacturaBorrador";
                    dto.EstadoTexto = "Hay un documento en borrador vinculado al pedido; la factura aún no se ha emitido.";
                }
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Traza fiscal (respuesta al finalizar) Cotizacion={Id}, Pedido={PedidoId}", idCotizacion, idPedido);
                dto.Error = "No se pudo leer el estado de endosso o factura desde el pedido.";
            }

            // The database name is added only when the order lives in a company other than the
            // current one, compared case-insensitively.
            if (!string.IsNullOrEmpty(empresaPedido)
                && !string.Equals(empresaPedido, _company.EmpresaActual, StringComparison.OrdinalIgnoreCase))
            {
                dto.EstadoTexto = dto.EstadoTexto + " (base de datos: " + empresaPedido;
            }

            return dto;
        }
    }
}
