/*
 * Compares each quote line's discount with the catalogue maximum for its product, falling back to
 * the maximum of the product's line when the product's own is zero or less. Items are read
 * dynamically by property name, and every lookup shares one connection. Any exception discards
 * partial results, so callers get either all messages or none.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    public partial class CotizacionPedidoService : ICotizacionPedidoService
    {
        public async Task<List<string>> SincronizarProductos(List<object> partidas)
        {
            var resultados = new List<string>();
            try
            {
                using var cnnCmp = new SqlConnection(_company.ConnectionString);
                
                foreach (dynamic p in partidas) 
                {
                    // A missing discount skips the item. Values above 1 are treated as percentages
                    // and scaled to fractions, so 15 becomes 0.15, while 0.15 stays unchanged.
                    decimal? maxPct = p.D_PorcDescuento == null ? null : (decimal?)Convert.ToDecimal(p.D_PorcDescuento);
                    if (!maxPct.HasValue) continue;
                    if (maxPct.HasValue && maxPct.Value > 1) maxPct = maxPct.Value / 100m;

                    int? idProducto = p.I_IdProducto == null ? null : (int?)Convert.ToInt32(p.I_IdProducto);
                    string codigo = ((string)p.C_CodigoProducto ?? "").Trim();

                    // Matches on either the id or the code, so one identifier is enough. If
                    // several rows match, only the first returned is used.
                    var prodBd = await cnnCmp.QueryFirstOrDefaultAsync<dynamic>(
                        @"SELECT 
                            CAST(D_PorcDescuentoMax AS DECIMAL(18,4)) as D_PorcDescuentoMax, 
                            I_IdLinea 
                          FROM tblme_productos 
                          WHERE I_IdProducto = @pid OR C_CodigoProducto = @cod", 
                        new { pid = idProducto, cod = codigo.Length > 0 ? codigo : null }
                    );

                    if (prodBd != null)
                    {
                        decimal pctOficial = Convert.ToDecimal(prodBd.D_PorcDescuentoMax);
                        int idLinea = Convert.ToInt32(prodBd.I_IdLinea);

                        // Applies the same percentage-to-fraction scaling as the quoted value, so
                        // both compare as fractions.
                        if (pctOficial > 1) pctOficial = pctOficial / 100m;

                        if (pctOficial <= 0 && idLinea > 0)
                        {
                            decimal? pctLinea = await cnnCmp.ExecuteScalarAsync<decimal?>(
                                @"SELECT D_PorcDescuentoMax 
                                  FROM tblme_lineas 
                                  WHERE I_IdLinea = @t",
                                new { t = idLinea }
                            );
                            // The line value is always divided by 100, and a missing line row
                            // yields 0.
                            pctOficial = pctLinea.GetValueOrDefault() / 100m;
                        }

                        // The 0.001 tolerance absorbs rounding. For example, 0.15 against 0.1505
                        // produces no message.
                        if (Math.Abs(pctOficial - maxPct.Value) > 0.001m)
                        {
                            resultados.Add($"✅ [COMP-SYNC] {(string)p.C_Descripcion}: Descuento Actualizado {maxPct.Value * 100m:N2} -> {pctOficial * 100m:N2}%");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error en SincronizarProductos");

                // Replaces the list so that messages gathered before the failure are not returned.
                resultados = new List<string>(); 
            }

            return resultados;
        }
    }
}
