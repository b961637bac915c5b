/*
 * Builds report context and queries over allowed data sources. ConstruirContextoCatalogo ranks the
 * active catalog against a prompt and renders a text list that always includes featured sources.
 * ListarColumnas and ConstruirReporte read column names from INFORMATION_SCHEMA. ConstruirReporte
 * only keeps columns and filters that really exist, and passes filter values as numbered
 * parameters instead of inlining them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public partial class EnlaceStudioReportService
{
    public async Task<string> ConstruirContextoCatalogo(string prompt = null, int max = 20)
    {
        var lista = await CatalogoFuentes(true);
        // An empty catalog yields an empty string rather than a header-only text.
        if (lista.Count == 0) return "";
        var tokens = Tokens(prompt);
        // Fuentes destacadas: si están activas, se incluyen SIEMPRE — la IA las
        // recibe como prioridad a construir. Evita que un campo marcado como
        // destacado desaparezca del contexto por no coincidir con el prompt o
        // por superar el límite general.
        var destacadas = lista.Where(c => c.Destacado).ToList();
        // Non-featured sources scoring zero are dropped; ties are ordered by source name so output
        // is stable.
        var resto = lista.Where(c => !c.Destacado).Select(c => (c, s: Score(c, tokens)))
            .Where(x => x.s > 0).OrderByDescending(x => x.s).ThenBy(x => x.c.Fuente).Select(x => x.c).ToList();
        // The cap never cuts featured sources: with max 20 and 3 featured, up to 17 others follow;
        // with 25 featured, all 25 are kept and no others.
        var elegidas = destacadas.Concat(resto).Take(Math.Max(max, destacadas.Count)).ToList();
        var sb = new StringBuilder();
        // Groups are sorted by category, with a null category grouped under "Sistema".
        foreach (var categoria in elegidas.GroupBy(c => c.Categoria ?? "Sistema").OrderBy(g => g.Key))
        {
            // Within a category, featured sources come first, then by name.
            foreach (var c in categoria.OrderByDescending(c => c.Destacado).ThenBy(c => c.Fuente))
                sb.Append("  - ").Append(c.Fuente).Append(" (").Append(c.Categoria).Append("): ").Append(c.Descripcion).Append('\n');
        }
        return sb.ToString();
    }
    public async Task<List<ColumnaInfo>> ListarColumnas(string fuente)
    {
        // Returns null, not an empty list, for a disallowed source, so callers must check for
        // null.
        if (!FuenteValidaPublica(fuente)) return null;
        using var cn = new SqlConnection(Cs());
        // Matches either "schema.table" or the bare table name, and lists columns in their
        // declared order.
        return (await cn.QueryAsync<ColumnaInfo>(@"SELECT COLUMN_NAME Nombre, DATA_TYPE TipoSql, IS_NULLABLE EsNullable FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA+'.'+TABLE_NAME=@f OR TABLE_NAME=@f ORDER BY ORDINAL_POSITION", new { f = fuente })).ToList();
    }
    public async Task<(bool Ok, string Mensaje, string Sql, List<Parametro> Parametros)> ConstruirReporte(ConstruirReporteDto m)
    {
        if (!FuenteValidaPublica(m.Fuente)) return (false, "La fuente no está permitida", "", new List<Parametro>());
        using var cn = new SqlConnection(Cs());
        // This case-insensitive set is the whitelist for both selected and filtered columns.
        var realCols = (await cn.QueryAsync<string>("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA+'.'+TABLE_NAME=@f OR TABLE_NAME=@f", new { f = m.Fuente })).ToHashSet(StringComparer.OrdinalIgnoreCase);
        if (realCols.Count == 0) return (false, "La fuente no existe", "", new List<Parametro>());
        // Unknown names are silently dropped, and names differing only in case collapse to their
        // first occurrence.
        var cols = (m.Columnas ?? new List<string>()).Where(realCols.Contains).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        if (cols.Count == 0) return (false, "Selecciona columnas válidas de la fuente", "", new List<Parametro>());
        var sb = new StringBuilder("SELECT ");
        sb.Append(string.Join(", ", cols.Select(Q))); sb.Append(" FROM "); sb.Append(Q(m.Fuente));
        var parametros = new List<Parametro>(); var wheres = new List<string>(); int p = 0;
        foreach (var f in m.Filtros ?? new List<FiltroDto>())
        {
            // The parameter counter advances only for kept filters: filters on Total, an unknown
            // column and Fecha give @p0 and @p1, with Orden matching.
            if (!realCols.Contains(f.Columna)) continue;
            // An operator outside OperadoresSql, or a null one, falls back to "=".
            var op = OperadoresSql.Contains((f.Operador ?? "").ToUpperInvariant().Trim()) ? (f.Operador.ToUpperInvariant().Trim() == "NOT LIKE" ? "NOT LIKE" : f.Operador.Trim()) : "=";
            string pn = "@p" + p;
            wheres.Add(Q(f.Columna) + " " + op + " " + pn);
            // The filter value travels only as a parameter value, never inside the SQL text.
            parametros.Add(new Parametro { Nombre = pn, DataType = 5, DefaultValue = f.Valor, Orden = p });
            p++;
        }
        // Kept filters are joined with AND; with none kept, no WHERE clause is added.
        if (wheres.Count > 0) sb.Append(" WHERE ").Append(string.Join(" AND ", wheres));
        var sql = sb.ToString();
        // A failed check returns no SQL and an empty parameter list, like the other failure paths.
        var v = Validar(sql); if (!v.Ok) return (false, "El filtro no es válido: " + v.Mensaje, "", new List<Parametro>());
        return (true, "SQL generado.", sql, parametros);
    }
}
