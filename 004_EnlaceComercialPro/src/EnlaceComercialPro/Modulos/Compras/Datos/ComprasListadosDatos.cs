/*
 * Builds SQL for paged purchasing lists by joining fixed ComprasSql fragments, optional filter
 * fragments and caller-supplied expressions, then runs it through Dapper as a multi-result query.
 * OrdenesAsync and FacturasAsync each read a page of dynamic rows and then a total count.
 * OrdenesAsync also reads a KPI row. TablaAutorizacionAsync supplies the flag that FacturasAsync
 * uses to choose its join.
 */
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Queries de listados del módulo Compras: OCs y Facturas.
/// </summary>
public static class ComprasListadosDatos
{
    /// <summary>
    /// Bandeja principal de OCs con paginación y KPIs.
    /// </summary>
    public static async Task<(List<object> items, int total, OcKpiRow kpis)> OrdenesAsync(
        System.Data.IDbConnection db,
        bool soloPendientes,
        string search,
        int idPlanta,
        DateTime? dDesde,
        DateTime? dHasta,
        long proveedorId,
        string? est,
        int offset,
        int limit,
        string saldoRealF)
    {
        // A filter fragment is appended only when its input is set. An empty search, an id of 0 or
        // less, or a null date adds nothing, so the builder can stay empty.
        var c = new StringBuilder();
        if (soloPendientes) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q001a);
        if (!string.IsNullOrEmpty(search)) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q002a);
        if (idPlanta > 0) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q003a);
        if (dDesde.HasValue) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q004a);
        if (dHasta.HasValue) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q005a);
        if (proveedorId > 0) c.Append(EnlaceComercialPro.Modulos.Compras.ComprasSql.q006a);

        // The filter block goes between q008a and q009a. saldoRealF is placed into q020a's
        // placeholder as text, not as a parameter.
        string sql = EnlaceComercialPro.Modulos.Compras.ComprasSql.q007a +
                     EnlaceComercialPro.Modulos.Compras.ComprasSql.q008a + c + EnlaceComercialPro.Modulos.Compras.ComprasSql.q009a +
                     EnlaceComercialPro.Modulos.Compras.ComprasSql.q010a +
                     EnlaceComercialPro.Modulos.Compras.ComprasSql.q011a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q012a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q013a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q014a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q015a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q016a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q017a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q018a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q019a +
                     string.Format(EnlaceComercialPro.Modulos.Compras.ComprasSql.q020a, saldoRealF) + EnlaceComercialPro.Modulos.Compras.ComprasSql.q021a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q022a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q023a +
                     EnlaceComercialPro.Modulos.Compras.ComprasSql.q024a + EnlaceComercialPro.Modulos.Compras.ComprasSql.q025a;

        // Every parameter is sent even when its fragment was left out, and a null search is sent
        // as an empty string.
        using var rReader = await db.QueryMultipleAsync(sql, new { offset, limit, search = search ?? "", idPlanta, dDesde, dHasta, proveedorId, estatus = est });
        // Result sets must be read in the order the SQL returns them: rows, then the count, then
        // the KPI row. ReadSingleAsync throws unless its set has exactly one row.
        var items = (await rReader.ReadAsync<dynamic>()).ToList();
        int total = await rReader.ReadSingleAsync<int>();

        var k = await rReader.ReadSingleAsync<OcKpiRow>();
        return (items, total, k);
    }

    /// <summary>True si existe la tabla de autorización (switch auth listado facturas).</summary>
    public static async Task<bool> TablaAutorizacionAsync(System.Data.IDbConnection db)
    {
        // Only a scalar of exactly 1 gives true, and any other value gives false.
        int n = await db.ExecuteScalarAsync<int>(EnlaceComercialPro.Modulos.Compras.ComprasSql.q026a);
        return n == 1;
    }

    /// <summary>Listado de facturas del módulo compras con paginación.</summary>
    public static async Task<(List<object> items, int total)> FacturasAsync(
        System.Data.IDbConnection db,
        bool autTablaOk,
        string? contabDb,
        string saldoRealF,
        bool soloSaldo,
        string search,
        int offset,
        int limit)
    {
        string authJoin = autTablaOk
            ? EnlaceComercialPro.Modulos.Compras.ComprasSql.q027a
            : EnlaceComercialPro.Modulos.Compras.ComprasSql.q028a;
        // The balance filter wraps saldoRealF between two fragments only when soloSaldo is set.
        // Otherwise this filter and the search filter are empty strings.
        string safeAccionWhere = soloSaldo ? EnlaceComercialPro.Modulos.Compras.ComprasSql.q029a + saldoRealF + EnlaceComercialPro.Modulos.Compras.ComprasSql.q030a : "";
        string safeAccionWhere2 = string.IsNullOrEmpty(search) ? "" : EnlaceComercialPro.Modulos.Compras.ComprasSql.q031a;

        // Both amount expressions start from the same fragment and are replaced only when an
        // accounting database name is given.
        string impConta = EnlaceComercialPro.Modulos.Compras.ComprasSql.q033a;
        string accionExprConta = EnlaceComercialPro.Modulos.Compras.ComprasSql.q033a;
        if (contabDb != null)
        {
            // Doubling each closing bracket keeps the name inside one bracketed identifier, so
            // Conta]X becomes [Conta]]X.
            string cs = "[" + contabDb.Replace("]", "]]") + EnlaceComercialPro.Modulos.Compras.ComprasSql.q035a;
            impConta = EnlaceComercialPro.Modulos.Compras.ComprasSql.q036a + cs + EnlaceComercialPro.Modulos.Compras.ComprasSql.q037a;
            accionExprConta = EnlaceComercialPro.Modulos.Compras.ComprasSql.q038a + cs + EnlaceComercialPro.Modulos.Compras.ComprasSql.q037a;
        }

        // The arguments fill q040a's placeholders 0 to 5 in this order, so the template and this
        // list must change together.
        string sql = string.Format(EnlaceComercialPro.Modulos.Compras.ComprasSql.q040a, saldoRealF, impConta, accionExprConta, authJoin, safeAccionWhere, safeAccionWhere2);

        using var rReader = await db.QueryMultipleAsync(sql, new { offset, limit, search = search ?? "" });
        var items = (await rReader.ReadAsync<dynamic>()).ToList();
        // Only two result sets are read here, with no KPI row as in OrdenesAsync.
        int total = await rReader.ReadSingleAsync<int>();
        return (items, total);
    }
}
