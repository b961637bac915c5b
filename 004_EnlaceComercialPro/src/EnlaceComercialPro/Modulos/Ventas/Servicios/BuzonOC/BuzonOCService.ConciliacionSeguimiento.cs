/*
 * Matches incoming order lines against a manual parts registry and against orders already in the
 * pipeline, records follow-up events, and loads invoice chains so they can be reduced to one
 * follow-up stage. ConciliarLineasAsync changes the line objects it is given in place, setting
 * Estado, HomologOk and HomologNota. AuditarAsync writes each event twice: once through
 * RegistrarAuditoriaAsync and once with a direct insert. Every failure in either write is
 * swallowed. CargarCadenaAsync returns one flat list that mixes invoice rows, payment rows and
 * delivery-report rows. Resumir reduces such a list to counts, totals and a single stage. Queries
 * run on a connection the caller supplies, and join the caller's transaction when one is passed.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Administracion.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>Implementación del buzón de órdenes de compra entrantes.</summary>
public partial class BuzonOCService : IBuzonOCService
    {
        // ---- Homologación SKU → producto ----
        /// <summary>Resultado de fijar un producto de catálogo en un renglón crudo del buzón.</summary>
        public sealed class HomologSkuResultado
        {
            /// <summary><c>true</c> si completó el renglón (el OC queda listo).</summary>
            public bool Ok { get; set; }
            public string? Error { get; set; }
            /// <summary>ProductID del producto elegido cuando <c>Ok</c>.</summary>
            public long ProductID { get; set; }
            /// <summary>ProductKey del producto elegido cuando <c>Ok</c>.</summary>
            public string? ProductKey { get; set; }
            /// <summary>Descripción del producto elegido cuando <c>Ok</c>.</summary>
            public string? ProductName { get; set; }
        }

        // ---- helpers XML ----
        private static readonly Regex ReChar = new(nsj.dltz(11780), RegexOptions.Compiled, TimeSpan.FromSeconds(1));
        /// <summary>
        /// The one-second match timeout makes a pathological input throw RegexMatchTimeoutException
        /// rather than run without limit.
        /// </summary>
        private static readonly Regex ReLow = new(nsj.dltz(11781), RegexOptions.Compiled, TimeSpan.FromSeconds(1));
        private static readonly Regex RePref = new(nsj.dltz(11782), RegexOptions.Compiled, TimeSpan.FromSeconds(1));
        // Estados terminales
        private static readonly HashSet<string> EstadosTerminales = new(StringComparer.OrdinalIgnoreCase)
        {
            nsj.dltz(11783), nsj.dltz(11784), nsj.dltz(11785), nsj.dltz(11786), nsj.dltz(11787),
            nsj.dltz(11788), nsj.dltz(11789), nsj.dltz(11790), nsj.dltz(11791), nsj.dltz(11792),
            nsj.dltz(9305), nsj.dltz(11793), nsj.dltz(11794), nsj.dltz(11795), nsj.dltz(11796),
            nsj.dltz(11797), nsj.dltz(11798), nsj.dltz(11799), nsj.dltz(11800), nsj.dltz(11801),
            nsj.dltz(11802), nsj.dltz(11776)
        };
        /// <summary>
        /// Position in this array is the stage order that Resumir uses to find the least advanced
        /// live invoice. Stages missing from the array rank after every listed one.
        /// </summary>
        private static readonly string[] EtapasFlujo =
        [
            nsj.dltz(11803), nsj.dltz(11804), nsj.dltz(3843), nsj.dltz(11805), nsj.dltz(11806)
        ];

        /// <summary>
        /// beid scopes both lookups. excluirDoc, when it has a value, keeps that document out of
        /// the pipeline orders, so an order being received does not match itself.
        /// </summary>
        private static async Task ConciliarLineasAsync(SqlConnection c, int beid, List<BuzonLineaDetalle> lineas, long? excluirDoc)
        {
            // If no line both sits outside the nsj.dltz(11807) state and has a part number, the
            // method returns before any query. In that case no line is touched, including lines
            // with a blank part number that would otherwise be reclassified.
            bool hayForaneas = lineas.Any(l => l.Estado != nsj.dltz(11807) && !string.IsNullOrWhiteSpace(l.ReqPartsNumber));
            if (!hayForaneas) return;
            // Cada forana se cruza con el registro manual (ReqPartsNumber ↔ PartsNumberClean)
            var lk = new Dictionary<string, (string num, int doc, string estado)>();
            await using (var cmd = new SqlCommand(nsj.dltz(11808), c))
            {
                cmd.Parameters.AddWithValue(nsj.dltz(2839), beid);
                await using var rd = await cmd.ExecuteReaderAsync();
                while (await rd.ReadAsync())
                    lk.TryAdd(rd.GetString(3), (rd.GetString(0), rd.GetInt32(1), rd.GetString(2)));
            }
            // Órdenes que YA maneja el pipeline (excluye este OC, que se está recibiendo)
            var orders = new List<(string num, int doc, string sat, string estado)>();
            // Only constant fragments are concatenated here. The exclusion fragment and its
            // parameter are added together, and only when excluirDoc has a value. The trailing
            // fragment trims OrdenCompra, maps NULL to an empty string and keeps its first 40
            // characters.
            await using (var cmd = new SqlCommand(nsj.dltz(11809) + (excluirDoc.HasValue ? nsj.dltz(11810) : "") + "), SUBSTRING(LTRIM(RTRIM(ISNULL(sat.OrdenCompra,''))),1,40)", c))
            {
                cmd.Parameters.AddWithValue(nsj.dltz(2839), beid);
                if (excluirDoc.HasValue) cmd.Parameters.AddWithValue(nsj.dltz(11811), excluirDoc.Value);
                await using var rd = await cmd.ExecuteReaderAsync();
                while (await rd.ReadAsync())
                    orders.Add((rd.GetString(0), rd.GetInt32(1), rd.GetString(2), rd.GetString(3)));
            }
            foreach (var l in lineas)
            {
                if (l.Estado == nsj.dltz(11807)) continue;                       // ya resuelta a mano
                // The part number goes through Norm so it can be compared with the registry keys.
                // A null part number becomes "", and "" skips both lookups.
                string pn = EnlaceComercialPro.Modulos.Administracion.Servicios.CatalogoPiezasService.Norm(l.ReqPartsNumber ?? "");
                // Sku and Modelo are trimmed, joined by the separator and upper-cased. The result
                // is compared case-insensitively with the sat column of pipeline orders.
                string sku = ((l.Sku ?? "").Trim() + nsj.dltz(11812) + (l.Modelo ?? "").Trim()).ToUpperInvariant();
                string? num = null; int doc = 0; bool viva = false;
                // A registry hit takes precedence. The pipeline orders are searched only when the
                // part number is non-blank and absent from lk. From the registry, the line counts
                // as live only when the entry's state equals nsj.dltz(11813).
                if (pn != "" && lk.TryGetValue(pn, out var m)) { num = m.num; doc = m.doc; viva = m.estado == nsj.dltz(11813); }
                else if (pn != "")
                {
                    var cand = orders.Where(o => string.Equals(o.sat, sku, StringComparison.OrdinalIgnoreCase)).ToList();
                    // The first candidate whose state differs from nsj.dltz(11814) is preferred.
                    // Otherwise the first candidate is used. A default tuple has a null num, which
                    // is how the no-candidate case shows up.
                    var v = cand.FirstOrDefault(o => o.estado != nsj.dltz(11814));
                    if (v.num == null) v = cand.FirstOrDefault();
                    if (v.num != null) { num = v.num; doc = v.doc; viva = v.estado != nsj.dltz(11814); }
                }
                // Outcomes in order. A live match gives state 11813 and a note carrying the order
                // number. Any other match gives 11814. A blank part number gives 11817 with
                // HomologOk false. An unmatched, non-blank part number gives 11819 with HomologOk
                // null. For example, a registry entry in a non-live state sets num without viva,
                // so it lands in 11814.
                if (viva)        { l.Estado = nsj.dltz(11813); l.HomologOk = true;  l.HomologNota = nsj.dltz(11815) + num; }
                else if (num != null) { l.Estado = nsj.dltz(11814);   l.HomologOk = false; l.HomologNota = nsj.dltz(11816); }
                else if (pn == "" || lk.ContainsKey(pn)) { l.Estado = nsj.dltz(11817);  l.HomologOk = false; l.HomologNota = lk.ContainsKey(pn) ? nsj.dltz(8174) : nsj.dltz(11818); }
                else { l.Estado = nsj.dltz(11819);  l.HomologOk = null;  l.HomologNota = nsj.dltz(11820); }
            }
        }

        /// <summary>
        /// Accion and Usuario fall back to fixed defaults when null. Each write has its own empty
        /// catch, so the direct insert still runs after the first write fails, and no error ever
        /// reaches the caller.
        /// </summary>
        private async Task AuditarAsync(SqlConnection c, int idEntrante, string? accion, string? detalle, string? usuario, SqlTransaction? tx = null)
        {
            var a = new BuzonBitacora { IdEntrante = idEntrante, Accion = accion ?? nsj.dltz(11776), Detalle = detalle, Usuario = usuario ?? nsj.dltz(11821) };
            try { await RegistrarAuditoriaAsync(c, a, tx); } catch { }
            try
            {
                // With a transaction, the insert is enlisted in it and commits or rolls back with
                // the caller's work. Without one, it runs on its own.
                var cmd = tx != null ? new SqlCommand(nsj.dltz(11822), c, tx) : new SqlCommand(nsj.dltz(11822), c);
                cmd.Parameters.AddWithValue(nsj.dltz(10777), idEntrante); cmd.Parameters.AddWithValue(nsj.dltz(11776), a.Accion);
                cmd.Parameters.AddWithValue(nsj.dltz(6677), (object?)a.Estado ?? DBNull.Value); cmd.Parameters.AddWithValue(nsj.dltz(11823), (object?)a.Detalle ?? DBNull.Value);
                cmd.Parameters.AddWithValue(nsj.dltz(8112), a.Usuario);
                await cmd.ExecuteNonQueryAsync();
            }
            catch { }
        }

        // Registra un evento manual del seguimiento en la misma bitácora que ya alimenta el pipeline (HU-88).
        private async Task RegistrarEventoAsync(int idEntrante, string accion, string? detalle, string? usuario)
        {
            // Opens and disposes its own connection, so the event is written outside any
            // transaction the caller may hold.
            await using var c = await Cx.AbrirAsync();
            await AuditarAsync(c, idEntrante, accion, detalle, usuario);
        }

        /// <summary>
        /// Columns are read by position in the order the query returns them. Estado and Detalle map
        /// NULL to null, and Fecha goes through Convert.ToDateTime.
        /// </summary>
        private static async Task<List<BuzonBitacora>> BitacoraAsync(SqlConnection c, int idEntrante)
        {
            var l = new List<BuzonBitacora>();
            await using var cmd = new SqlCommand(nsj.dltz(11824), c);
            cmd.Parameters.AddWithValue(nsj.dltz(10777), idEntrante);
            await using var rd = await cmd.ExecuteReaderAsync();
            while (await rd.ReadAsync())
                l.Add(new BuzonBitacora { Id = rd.GetInt64(0), IdEntrante = rd.GetInt32(1), Accion = rd.GetString(2), Estado = rd.IsDBNull(3) ? null : rd.GetString(3), Detalle = rd.IsDBNull(4) ? null : rd.GetString(4), Usuario = rd.GetString(5), Fecha = Convert.ToDateTime(rd.GetValue(6)) });
            return l;
        }

        // ---- verificación de schema ----
        private static async Task<bool> ExisteSchemaAsync(SqlConnection c, SqlTransaction? tx = null)
        {
            // Any exception leaves the result false. ExecuteScalar returns null only when there is
            // no row, so a row whose first column is NULL still counts as existing, because DBNull
            // is not null.
            bool existe = false;
            try
            {
                var cmd = tx != null ? new SqlCommand(nsj.dltz(11825), c, tx) : new SqlCommand(nsj.dltz(11825), c);
                existe = await cmd.ExecuteScalarAsync() != null;
            }
            catch { }
            return existe;
        }

        // ---- Carga la cadena (factura ⋈ tickets) por sus documentos ----
        internal static async Task<List<BuzonFacturaSeguimiento>> CargarCadenaAsync(SqlConnection c, IEnumerable<int> ids, SqlTransaction? tx = null)
        {
            var l = new List<BuzonFacturaSeguimiento>();
            // Only positive ids are kept, and duplicates are removed. For example, {7, 7, 0, 12}
            // becomes [7, 12]. An empty result returns an empty list without querying.
            var list = ids.Where(x => x > 0).Distinct().ToList();
            if (list.Count == 0) return l;
            // Only parameter names are concatenated, one per id, each suffixed with its index (0
            // and 1 in the example above). The values are bound separately under nsj.dltz(11837)
            // plus the same index.
            string inc = string.Join(nsj.dltz(7479), list.Select((_, i) => nsj.dltz(11826) + i));
            string et = nsj.dltz(11828);
            string gb = nsj.dltz(11830);
            string pagosSel = nsj.dltz(11832);
            string pagosGb = nsj.dltz(11833);
            string brkSel = nsj.dltz(11835);
            string brkGb = nsj.dltz(11836);
            var cmd = tx != null ? new SqlCommand(et + inc + gb, c, tx) : new SqlCommand(et + inc + gb, c);
            for (int i = 0; i < list.Count; i++) cmd.Parameters.AddWithValue(nsj.dltz(11837) + i, list[i]);
            // Each reader is disposed before the next command runs. A connection without multiple
            // active result sets allows only one open reader at a time.
            await using (var rd = await cmd.ExecuteReaderAsync())
            {
                while (await rd.ReadAsync())
                {
                    // Flag columns count as true only when they equal 1. A NULL balance becomes 0.
                    l.Add(new BuzonFacturaSeguimiento { IdEntrante = rd.GetInt32(0), Documento = rd.GetInt64(1), Factura = rd.GetString(2), FacturaFecha = Convert.ToDateTime(rd.GetValue(3)), Timbrada = rd.GetInt32(4) == 1, SatStatus = rd.IsDBNull(5) ? null : rd.GetString(5), Folio = rd.IsDBNull(6) ? null : rd.GetString(6), Total = rd.GetDecimal(7), Saldo = rd.IsDBNull(8) ? 0 : rd.GetDecimal(8), Cancelada = rd.GetInt32(9) == 1, Razon = rd.IsDBNull(10) ? null : rd.GetString(10), EnviadaEn = rd.IsDBNull(11) ? null : Convert.ToDateTime(rd.GetValue(11)), Tickets = rd.GetInt32(12), FechaSalida = rd.IsDBNull(13) ? null : Convert.ToDateTime(rd.GetValue(13)), Entregada = rd.GetInt32(14) == 1, FechaEntrega = rd.IsDBNull(15) ? null : Convert.ToDateTime(rd.GetValue(15)), Cfdis = rd.IsDBNull(16) ? null : rd.GetString(16) });
                }
            }
            var cmdP = tx != null ? new SqlCommand(pagosSel + inc + pagosGb, c, tx) : new SqlCommand(pagosSel + inc + pagosGb, c);
            for (int i = 0; i < list.Count; i++) cmdP.Parameters.AddWithValue(nsj.dltz(11837) + i, list[i]);
            await using (var rd = await cmdP.ExecuteReaderAsync())
            {
                while (await rd.ReadAsync())
                {
                    // Payment rows fill only IdEntrante, Documento and the payment fields, leaving
                    // the invoice properties at their defaults. Consumers must tell the row kinds
                    // apart.
                    var f2 = new BuzonFacturaSeguimiento { IdEntrante = rd.GetInt32(0), Documento = rd.GetInt64(1), FechaPago = rd.IsDBNull(2) ? null : Convert.ToDateTime(rd.GetValue(2)), ImportePago = rd.GetDecimal(3), FormaPago = rd.IsDBNull(4) ? null : rd.GetString(4), FolioPago = rd.IsDBNull(5) ? null : rd.GetString(5), DocumentoPago = rd.IsDBNull(6) ? null : rd.GetInt64(6) };
                    l.Add(f2);
                }
            }
            var cmdB = tx != null ? new SqlCommand(brkSel + inc + brkGb, c, tx) : new SqlCommand(brkSel + inc + brkGb, c);
            for (int i = 0; i < list.Count; i++) cmdB.Parameters.AddWithValue(nsj.dltz(11837) + i, list[i]);
            await using (var rd = await cmdB.ExecuteReaderAsync())
            {
                while (await rd.ReadAsync())
                {
                    // Report rows likewise carry only the key columns plus the report date and
                    // document.
                    var f2 = new BuzonFacturaSeguimiento { IdEntrante = rd.GetInt32(0), Documento = rd.GetInt64(1), ReporteFecha = rd.IsDBNull(2) ? null : Convert.ToDateTime(rd.GetValue(2)), DocumentoReporte = rd.IsDBNull(3) ? null : rd.GetInt64(3) }; l.Add(f2);
                }
            }
            return l;
        }

        // Resumen compacto del seguimiento de una OC.
        internal static BuzonSeguimientoResumen Resumir(IEnumerable<BuzonFacturaSeguimiento> facturas)
        {
            // Counts and totals come from live rows only, except Canceladas, which counts every
            // non-live row. Saldo sums only stamped live rows.
            var all = facturas.ToList(); var vivas = all.Where(f => f.Viva).ToList();
            var r = new BuzonSeguimientoResumen
            {
                Facturas = vivas.Count, Borradores = vivas.Count(f => f.Etapa == nsj.dltz(11803)),
                Timbradas = vivas.Count(f => f.Timbrada), Enviadas = vivas.Count(f => f.EnviadaEn.HasValue),
                Cobradas = vivas.Count(f => f.Etapa == nsj.dltz(11806)), Canceladas = all.Count(f => !f.Viva),
                TotalFacturado = vivas.Sum(f => f.Total), Saldo = vivas.Where(f => f.Timbrada).Sum(f => f.Saldo)
            };
            // Any live row in stage nsj.dltz(11779) decides the stage outright. Otherwise the
            // least advanced live stage by EtapasFlujo position wins; for example, stages at
            // positions 3 and 1 yield position 1. With no live rows but some cancelled ones, the
            // stage is nsj.dltz(3616). With no rows at all, Etapa keeps its default.
            if (vivas.Any(f => f.Etapa == nsj.dltz(11779))) r.Etapa = nsj.dltz(11779);
            else if (vivas.Count > 0) r.Etapa = vivas.Select(f => f.Etapa).OrderBy(e => Array.IndexOf(EtapasFlujo, e) < 0 ? int.MaxValue : Array.IndexOf(EtapasFlujo, e)).First();
            else if (r.Canceladas > 0) r.Etapa = nsj.dltz(3616);
            return r;
        }
    }
