/*
 * Searches the order mailbox on a single opened connection. It normalizes the filter, gets a total
 * and one page of rows from the repository, and then attaches follow-up records to the in-progress
 * and completed rows on that page. Only the status, text, paging and dates are cleaned here.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        public async Task<BuzonBusquedaResultado> BuscarPedidosAsync(BuzonBusquedaFiltro f)
        {
            var estadosValidos = new[]
            {
                EstadoPedido.Pendiente,
                EstadoPedido.EnProceso,
                EstadoPedido.Completado,
                EstadoPedido.Incompleto
            };

            // Any status outside the four accepted values, or a blank one, is passed on as null.
            string? estado = !string.IsNullOrWhiteSpace(f.Estado) && estadosValidos.Contains(f.Estado)
                ? f.Estado
                : null;

            var texto = (f.Texto ?? "").Trim();
            if (texto.Length > 200) texto = texto.Substring(0, 200);
            // Escapes LIKE wildcards so they match literally, for example "50%_a" becomes
            // "%50[%][_]a%". "[" is replaced first; otherwise the brackets added by the later
            // replacements would be escaped again.
            string like = $"%{texto.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")}%";

            // A limit of 0 becomes 1 and a limit of 500 becomes 200, so a page always has between
            // 1 and 200 rows.
            int limit = Math.Clamp(f.Limit, 1, 200);
            int offset = Math.Max(0, f.Offset);

            // Hasta is moved to midnight of the next day, so 14:30 on the 5th becomes 00:00 on the
            // 6th and the bound covers the whole chosen day.
            DateTime? hasta = f.Hasta?.Date.AddDays(1);
            DateTime? desde = f.Desde?.Date;

            await using var cn = new SqlConnection(_cfg.GetConexionIBC());
            await cn.OpenAsync();

            try { await AuditarAsync(cn, null); } catch (Exception ex) { OC_LOG(_log, ex, "audit_cansado"); }

            var total = await _repo.ContarPedidosAsync(cn, estado, desde, hasta, texto, like, offset, limit);

            var rows = await _repo.ListarPedidosAsync(cn, estado, desde, hasta, texto, like, offset, limit);
            var items = rows.ToList();

            // Only completed and in-progress rows are looked up for follow-up. The query is lazy
            // and is enumerated inside the batch call.
            var pendientesDte = items.Where(x => x.Estado == EstadoPedido.Completado || x.Estado == EstadoPedido.EnProceso).Select(x => x.IdEntrante);
            
            // If follow-up fails, the error is only logged and the page is still returned, with
            // those rows left without Seguimiento.
            try 
            {
                var segs = (await _repo.ListarSeguimientosBatchAsync(cn, pendientesDte)).ToList();
                // Groups follow-up records by order, so each order gets one normalized
                // Seguimiento.
                var dict = segs
                    .GroupBy(x => x.IdEntrante)
                    .ToDictionary(g => g.Key, g => NormalizarSeguimiento(g));

                foreach (var row in items)
                {
                    if (dict.TryGetValue(row.IdEntrante, out var s))
                        row.Seguimiento = s;
                }
            }
            catch (Exception ex)
            {
                OC_LOG(_log, ex, "probar_honesta");
            }

            return new BuzonBusquedaResultado
            {
                Items = items,
                Total = total,
                Offset = offset,
                Limit = limit
            };
        }
    }
}
