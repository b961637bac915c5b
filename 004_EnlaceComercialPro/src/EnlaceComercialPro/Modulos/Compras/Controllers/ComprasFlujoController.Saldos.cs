/*
 * Members of ComprasFlujoController that the RetornoYSaldos piece calls and that stand in no piece, written from
 * their callers: the RFC pattern, the company's CFDI database (cached per RFC) and the folio
 * expression, whose text is not in the source (compile-only).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static readonly System.Text.RegularExpressions.Regex _rxRfc = new("^[A-ZÑ&]{3,4}[0-9]{6}[A-Z0-9]{3}$");

    private async Task<string> ResolverContabDb(SqlConnection cn, string rfcEmpresa)
    {
        var rfc = (rfcEmpresa ?? "").Trim();
        if (_contabDbCache.TryGetValue(rfc, out var db)) return db;
        db = await ResolverBdCfdiAsync(cn, rfc);
        if (db.Length > 0) _contabDbCache[rfc] = db;
        return db;
    }

    private static string FolioSql(string alias, string columna) => ComprasFlujoSql.Folio(alias, columna);
}
