/*
 * Reads the report studio's source catalogue, saved reports and database object names, opening a
 * new SQL connection per call and taking query texts from nsj.dltz. The catalogue search loads the
 * whole catalogue once, then filters and sorts it in memory. Object and table listings put names
 * tied to TablasPrincipales ahead of the rest. A shared _catalogoDisponible flag, cleared by one
 * specific SQL error, makes every later catalogue call return an empty list without querying.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public partial class EnlaceStudioReportService
    {
        public async Task<List<CatalogoFuente>> ListarCatalogoAsync(bool soloHabilitadasConDesc)
        {
            // Nothing here sets the flag back to true, so once cleared, callers keep getting an
            // empty list instead of repeated queries.
            if (!_catalogoDisponible)
                return new List<CatalogoFuente>();

            try
            {
                using var cn = new SqlConnection(ObtenerCadenaConexion());
                var sql = nsj.dltz(16872);
                if (soloHabilitadasConDesc)
                    sql += nsj.dltz(16873);
                return (await cn.QueryAsync<CatalogoFuente>(sql)).ToList();
            }
            catch (SqlException ex) when (ex.Number == (int)nsh.dltr(5597))
            {
                // Only the SQL error whose number equals nsh.dltr(5597) is caught; any other
                // exception reaches the caller.
                _catalogoDisponible = false;
                return new List<CatalogoFuente>();
            }
        }

        private static async Task<object?> LeerValorAsync(SqlDataReader rd, int i)
        {
            if (await rd.IsDBNullAsync(i))
                return null;

            var tipo = rd.GetFieldType(i);
            if (tipo == typeof(string))
            {
                using (TextReader lector = rd.GetTextReader(i))
                {
                    // The buffer caps how much text is read, so a long column is never fully
                    // loaded; the loop ends when the buffer is full or the reader returns zero.
                    var buffer = new char[(int)nsh.dltr(5603)];
                    int leidos = 0;
                    int n;
                    while (leidos < buffer.Length && (n = await lector.ReadAsync(buffer, leidos, buffer.Length - leidos)) > 0)
                        leidos += n;

                    // If more characters were read than the nsh.dltr(5582) limit, the text is cut
                    // to that limit and the nsj.dltz(5671) suffix is appended; otherwise it is
                    // returned as read.
                    return leidos > (int)nsh.dltr(5582)
                        ? new string(buffer, 0, (int)nsh.dltr(5582)) + nsj.dltz(5671)
                        : new string(buffer, 0, leidos);
                }
            }

            // Binary columns are reported as a fixed text, never as their bytes.
            if (tipo == typeof(byte[]))
                return nsj.dltz(16874);

            return rd.GetValue(i);
        }

        public async Task<List<ReporteResumen>> ListarReportesAsync()
        {
            using var cn = new SqlConnection(ObtenerCadenaConexion());
            return (await cn.QueryAsync<ReporteResumen>(nsj.dltz(16875))).ToList();
        }

        public async Task<List<CatalogoFuente>> BuscarCatalogoAsync(string? q, string? categoria, bool soloFaltantes)
        {
            // Passing false loads the full catalogue and the filters below run in memory; an
            // unavailable catalogue yields an empty result.
            IEnumerable<CatalogoFuente> lista = await ListarCatalogoAsync(false);

            if (!string.IsNullOrWhiteSpace(q))
            {
                var nq = Normalizar(q);
                // Both the search text and each field pass through Normalizar, so matching applies
                // the same folding to both sides.
                lista = lista.Where(c => Normalizar(c.Fuente).Contains(nq) || Normalizar(c.Descripcion).Contains(nq));
            }

            if (!string.IsNullOrWhiteSpace(categoria))
                lista = lista.Where(c => c.Categoria == categoria);

            if (soloFaltantes)
                lista = lista.Where(c => string.IsNullOrWhiteSpace(c.Descripcion));

            // Featured sources come first, then order by category and source name.
            return lista
                .OrderByDescending(c => c.Destacado)
                .ThenBy(c => c.Categoria)
                .ThenBy(c => c.Fuente)
                .ToList();
        }

        public async Task<List<object>> BuscarObjetosAsync(string? q)
        {
            using var cn = new SqlConnection(ObtenerCadenaConexion());
            // A null search becomes empty text, and surrounding spaces never enter the pattern.
            q = (q ?? "").Trim();
            var like = nsj.dltz(3912) + q + nsj.dltz(3912);

            // Dapper expands the tabs array into a parameter list; only the first query receives
            // it.
            var primeros = await cn.QueryAsync<string>(nsj.dltz(16876), new { q, like, tabs = TablasPrincipales.ToArray() });
            var segundos = await cn.QueryAsync<string>(nsj.dltz(16877), new { q, like });

            var resultado = new List<object>();
            // Names from the first query come before those from the second, each tagged with its
            // own kind text.
            foreach (var nombre in primeros)
                resultado.Add(new { nombre, tipo = nsj.dltz(16878) });
            foreach (var nombre in segundos)
                resultado.Add(new { nombre, tipo = nsj.dltz(2513) });
            return resultado;
        }

        public async Task<List<string>> ListarTablasAsync(int max)
        {
            using var cn = new SqlConnection(ObtenerCadenaConexion());
            // Names matching TablasPrincipales come first, followed by the other query, which is
            // built with max.
            var lista = (await cn.QueryAsync<string>(nsj.dltz(16879), new { tabs = TablasPrincipales.ToArray() })).ToList();
            var resto = (await cn.QueryAsync<string>(nsj.dltz(16880) + max + nsj.dltz(16881))).ToList();
            lista.AddRange(resto);
            return lista;
        }
    }
}
