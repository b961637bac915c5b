/*
 * Reads report data from a company's accounting database with Dapper, opening one short-lived
 * SqlConnection per call. Every query names its tables through the contabDb prefix, so a
 * connection string without a database, as built by ConexionInstancia, can reach them. Monthly
 * figures come from cat_SaldosCuentas, whose per-month columns (Cargos{m}, Abonos{m},
 * SaldoFinal{m}) are chosen by writing the month number into the column name. Entry-level figures
 * come from pol_PolizasC and pol_PolizasD. Month numbers are spliced into the SQL text, so each
 * must match an existing column, while exercise and account ids are bound as parameters.
 */
using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

/// <summary>
/// Lecturas en la BD de contabilidad de una empresa. Todo acepta cualquier mes
/// (delMes..alMes para balanza/movimientos; el mes es una variable en el query de una cuenta).
/// </summary>
public static class ReportesContablesDatos
{
    public static string ConexionInstancia(string conexionEmpresa)
    {
        // Keeps the server, credentials and other settings of the company string but drops the
        // database keyword, so the connection opens on the login's default database and the
        // queries must qualify their tables themselves.
        var builder = new SqlConnectionStringBuilder(conexionEmpresa);
        builder.Remove("Database");
        builder.Remove("Initial Catalog");
        return builder.ConnectionString;
    }

    /// <summary>Ejercicios que existen en la BD (para llenar el selector año/ejercicio).</summary>
    public static async Task<List<int>> EjerciciosAsync(string cs, string contabDb)
    {
        using var cn = new SqlConnection(cs);
        // Rows come back in ID_Ejercicio order, and an empty table yields an empty list.
        var res = await cn.QueryAsync<int>($"SELECT ID_Ejercicio FROM {contabDb}.Ejercicios ORDER BY ID_Ejercicio");
        return [.. res];
    }

    /// <summary>El ID_Ejercicio del ejercicio cuyo año sea <paramref name="anio"/>; 0 si no hay ninguno.</summary>
    public static async Task<int> EjercicioIdAsync(string cs, string contabDb, int anio)
    {
        using var cn = new SqlConnection(cs);
        // When no row has Ejercicio = anio, QueryFirstOrDefaultAsync<int> returns default(int),
        // which is the documented 0. If a year repeats, TOP 1 with ORDER BY takes the lowest id.
        return await cn.QueryFirstOrDefaultAsync<int>(
            $"SELECT TOP 1 ID_Ejercicio FROM {contabDb}.Ejercicios WHERE Ejercicio = @anio ORDER BY ID_Ejercicio",
            new { anio });
    }

    /// <summary>
    /// Número de pólizas del ejercicio en el rango de periodos <paramref name="pIni"/>..<paramref name="pFin"/>.
    /// </summary>
    public static async Task<int> PolizasDelPortalAsync(string cs, string contabDb, int ej, int pIni, int pFin)
    {
        using var cn = new SqlConnection(cs);
        // Counts headers whose Periodo is in pIni..pFin inclusive and whose Status is neither
        // 'Cancelada' nor 'Borrador'. A NULL Status also fails the <> tests and is not counted.
        // The ej argument is the exercise id compared with ID_Ejercicio.
        return await cn.ExecuteScalarAsync<int>(
            $"SELECT COUNT(*) FROM {contabDb}.pol_PolizasC WHERE ID_Ejercicio = @ej AND Periodo >= @p1 AND Periodo <= @p2 AND Status <> 'Cancelada' AND Status <> 'Borrador'",
            new { ej, p1 = pIni, p2 = pFin });
    }

    /// <summary>
    /// Cargos del rango de meses `pIni..pFin`: los que trae el saldo acumulado por mes del
    /// ejercicio contra los que suman los renglones-póliza del mismo rango.
    /// </summary>
    public static async Task<(decimal cargos, decimal creditos)> CargosSaldosVsMovimientosAsync(string cs, string contabDb, int anio, int ej, int pIni, int pFin)
    {
        var sq = new List<string>();
        // Builds one summand per month. For pIni = 2 and pFin = 4 the text is "COALESCE(Cargos2,
        // 0) + COALESCE(Cargos3, 0) + COALESCE(Cargos4, 0)". pIni must not exceed pFin, because an
        // empty list leaves nothing inside CAST.
        for (var m = pIni; m <= pFin; m++) sq.Add($"COALESCE(Cargos{m}, 0)");
        var lista = string.Join(" + ", sq);

        using var cn = new SqlConnection(cs);
        // First value: stored monthly charges of 'REGISTRO' accounts in exercise ej. Each row's
        // sum is cast to decimal(21,6) before SUM, and COALESCE turns no rows into 0.
        var cargos = await cn.ExecuteScalarAsync<decimal>(
            $"SELECT COALESCE(SUM(CAST({lista} AS decimal(21,6))),0) FROM {contabDb}.cat_SaldosCuentas S JOIN {contabDb}.cat_CuentasContables C ON C.ID_CuentaContable = S.ID_CuentaContable WHERE S.ID_Ejercicio = @ej AND C.TipoCuentaContable = 'REGISTRO'",
            new { ej });
        // Second value, returned in the creditos slot: the Cargo of entry lines whose header has
        // ID_Ejercicio = ej, the same period range and the same status exclusions as
        // PolizasDelPortalAsync. Both this query and the balance query above filter by
        // ej.
        var creditos = await cn.ExecuteScalarAsync<decimal>(
            $"SELECT COALESCE(SUM(CAST(D.Cargo AS decimal(21,6))),0) FROM {contabDb}.pol_PolizasD D JOIN {contabDb}.pol_PolizasC CC ON CC.ID_Poliza = D.ID_Poliza WHERE CC.ID_Ejercicio = @ej AND CC.Periodo >= @p1 AND CC.Periodo <= @p2 AND CC.Status <> 'Cancelada' AND CC.Status <> 'Borrador'",
            new { ej, p1 = pIni, p2 = pFin });
        return (cargos, creditos);
    }

    /// <summary>
    /// Balanza de comprobación de un nivel sobre el rango de meses `delMes..alMes`:
    /// saldo inicial, cargos, abonos y saldo final de cada cuenta.
    /// </summary>
    public static async Task<List<object>> BalanzaAsync(string cs, string contabDb, int ej, int delMes, int alMes, int nivel, int seg1, bool incluirOrden)
    {
        // Si el rango arranca en mes > 1, el saldo inicial es el final del mes anterior.
        string selIni = delMes > 1 ? $"S.SaldoFinal{delMes - 1}" : "S.SaldoInicial";
        // The closing balance is the stored SaldoFinal of alMes. For example, delMes = 4 and alMes
        // = 6 reads SaldoFinal3 as the opening, sums Cargos4..6 and Abonos4..6, and reads
        // SaldoFinal6.
        string selFin = $"S.SaldoFinal{alMes}";
        var sqCargos = new List<string>();
        var sqAbonos = new List<string>();
        for (var m = delMes; m <= alMes; m++)
        {
            sqCargos.Add($"COALESCE(S.Cargos{m},0)");
            sqAbonos.Add($"COALESCE(S.Abonos{m},0)");
        }
        var listaCargos = string.Join(" + ", sqCargos);
        var listaAbonos = string.Join(" + ", sqAbonos);

        // Filtros por nivel y cuentas de orden.
        var selected = new List<string>{ "S.ID_Ejercicio = @ej", "C.ID_Ejercicio = @ej" };
        // Level 1 keeps codes no longer than the first segment plus one character, so seg1 = 3
        // gives LEN(Codigo) <= 4. Level 2 uses the stored Nivel column. Any other nivel adds no
        // level filter and returns every account.
        if (nivel == 1)      selected.Add($"LEN(C.Codigo) <= {seg1 + 1}");
        else if (nivel == 2) selected.Add("C.Nivel <= 2");
        if (!incluirOrden)   selected.Add("C.TipoCuentaContable <> 'ORDEN'");
        var sel = string.Join(" AND ", selected);

        // sel always holds the exercise filter on both balances and catalog, so the join only
        // pairs rows of exercise ej.
        string sql = $@"SELECT C.Codigo, C.Nombre, {selIni} AS SaldoInicial, {listaCargos} AS Cargos, {listaAbonos} AS Abonos, {selFin} AS SaldoFinal
FROM {contabDb}.cat_SaldosCuentas S JOIN {contabDb}.cat_CuentasContables C ON C.ID_CuentaContable = S.ID_CuentaContable
WHERE {sel}
ORDER BY C.Codigo";

        using var cn = new SqlConnection(cs);
        // Each row is a Dapper dynamic row, boxed as object, with columns Codigo, Nombre,
        // SaldoInicial, Cargos, Abonos and SaldoFinal, in code order.
        var res = await cn.QueryAsync(sql, new { ej });
        return [.. res];
    }

    /// <summary>
    /// Cuentas de balance con su saldo al mes `mes`, ordenadas por el primer segmento del código.
    /// </summary>
    public static async Task<List<object>> CuentasMayorBalanceAsync(string cs, string contabDb, int ej, int mes, int seg1)
    {
        // mes becomes a column suffix, so mes = 12 reads SaldoFinal12.
        string selected = $"S.SaldoFinal{mes}";

        using var cn = new SqlConnection(cs);
        // Keeps 'REGISTRO' accounts whose code does not start with 5 followed by 0–8, which is the
        // complement of the set used by the two income methods below. Ordering by the first seg1 +
        // 1 characters groups accounts under their top segment before sorting by full code.
        var res = await cn.QueryAsync(
            $"SELECT C.Codigo, C.Nombre, {selected} AS Saldo FROM {contabDb}.cat_SaldosCuentas S JOIN {contabDb}.cat_CuentasContables C ON C.ID_CuentaContable = S.ID_CuentaContable WHERE S.ID_Ejercicio = @ej AND C.TipoCuentaContable = 'REGISTRO' AND C.Codigo NOT LIKE '5[0-8]%' ORDER BY left(C.Codigo, {seg1 + 1}), C.Codigo",
            new { ej });
        return [.. res];
    }

    /// <summary>Nombres de las cuentas del catálogo.</summary>
    public static async Task<List<object>> NombresCuentasAsync(string cs, string contabDb)
    {
        using var cn = new SqlConnection(cs);
        // Returns the whole catalog, not limited to an exercise, sorted by Codigo.
        var res = await cn.QueryAsync(
            $"""
            SELECT Nombre, ID_CuentaContable, NumeroCuenta, SubCuenta, Subnumero FROM {contabDb}.cat_CuentasContables ORDER BY Codigo
            """);
        return [.. res];
    }

    /// <summary>Utilidad del ejercicio hasta el mes `mes`: suma de los saldos de las cuentas de resultados.</summary>
    public static async Task<double> UtilidadEjercicioAsync(string cs, string contabDb, int ej, int mes)
    {
        string selected = $"S.SaldoFinal{mes}";

        using var cn = new SqlConnection(cs);
        // Sums SaldoFinal{mes} of 'REGISTRO' accounts matching '5[0-8]%'. COALESCE and the default
        // of QueryFirstOrDefaultAsync<double> both turn an empty set into 0. The result is a
        // double, whereas the charge totals above are decimal.
        return await cn.QueryFirstOrDefaultAsync<double>(
            $"SELECT COALESCE(SUM({selected}),0) FROM {contabDb}.cat_SaldosCuentas S INNER JOIN {contabDb}.cat_CuentasContables C ON C.ID_CuentaContable = S.ID_CuentaContable WHERE S.ID_Ejercicio = @ej AND C.TipoCuentaContable = 'REGISTRO' AND C.Codigo LIKE '5[0-8]%'",
            new { ej });
    }

    /// <summary>Cuentas de resultados con su saldo al mes `mes`.</summary>
    public static async Task<List<object>> CuentasResultadosAsync(string cs, string contabDb, int ej, int mes)
    {
        string selected = $"S.SaldoFinal{mes}";

        using var cn = new SqlConnection(cs);
        // Uses the same account filter and month column as UtilidadEjercicioAsync, so these
        // balances add up to that method's total for the same ej and mes.
        var res = await cn.QueryAsync(
            $"SELECT C.Codigo, C.Nombre, {selected} AS Saldo FROM {contabDb}.cat_SaldosCuentas S JOIN {contabDb}.cat_CuentasContables C ON C.ID_CuentaContable = S.ID_CuentaContable WHERE S.ID_Ejercicio = @ej AND C.TipoCuentaContable = 'REGISTRO' AND C.Codigo LIKE '5[0-8]%' ORDER BY C.Codigo",
            new { ej });
        return [.. res];
    }

    /// <summary>
    /// Catálogo de cuentas de la empresa: ID_CuentaContable, Nombre, CargoOAbono y Seccion.
    /// </summary>
    public static async Task<List<object>> CatalogoCuentasAsync(string cs, string contabDb)
    {
        using var cn = new SqlConnection(cs);
        var res = await cn.QueryAsync(
            $"""
            SELECT ID_CuentaContable, Nombre, CargoOAbono, Seccion FROM {contabDb}.cat_CuentasContables ORDER BY ID_CuentaContable
            """);
        return [.. res];
    }

    /// <summary>
    /// Una fila de cat_CuentasContables por código; null si no existe.
    /// </summary>
    public static async Task<IDictionary<string, object?>?> CuentaAsync(string cs, string contabDb, string codigo)
    {
        using var cn = new SqlConnection(cs);
        // Several columns are aliased, and NumeroCuenta and Nombre are each returned a second time
        // under another name, so the dictionary keys are these aliases. There is no ORDER BY, so
        // if Codigo repeats, whichever row comes first is used.
        dynamic? res = await cn.QueryFirstOrDefaultAsync(
            $"""
            SELECT Nivel, NumeroCuenta, SubCuenta AS Subcuenta, Subnumero, TipoCuentaContable AS TipoC, Nombre AS NombreCh, NatCuenta, CargoOAbono, NumeroCuenta AS [Num. Cta.], Nombre AS [Nombre Cta.] FROM {contabDb}.cat_CuentasContables WHERE Codigo = @cod
            """,
            new { cod = codigo });
        // A non-generic Dapper row implements IDictionary<string, object>, which lets the cast
        // expose the columns by alias. No matching row gives null.
        return res is not null ? (IDictionary<string, object?>)res : null;
    }

    /// <summary>Saldo de una cuenta al inicio del mes `delMes` del ejercicio: el saldo final del mes
    /// anterior, o el saldo inicial del ejercicio cuando <c>delMes = 1</c>.</summary>
    public static async Task<double> SaldoInicialCuentaAsync(string cs, string contabDb, int idCuenta, int ej, int delMes)
    {
        // Uses the same opening-balance rule as BalanzaAsync, so both give the same figure for one
        // account and delMes. delMes = 1 reads SaldoInicial.
        string selIni = delMes > 1 ? $"S.SaldoFinal{delMes - 1}" : "S.SaldoInicial";
        string sql = $"SELECT COALESCE({selIni},0) FROM {contabDb}.cat_SaldosCuentas S WHERE S.ID_CuentaContable = @id AND S.ID_Ejercicio = @ej";

        using var cn = new SqlConnection(cs);
        // A missing balance row and a NULL column both return 0.
        return await cn.QueryFirstOrDefaultAsync<double>(sql, new { id = idCuenta, ej });
    }

    /// <summary>Renglones-póliza de una cuenta en los meses `delMes..alMes` del año.</summary>
    public static async Task<List<object>> MovimientosCuentaAsync(string cs, string contabDb, int idCuenta, int anio, int delMes, int alMes)
    {
        // Filters lines by their own Ejercicio and Periodo columns without joining the header, so,
        // unlike the counts above, header status is not checked here. Results are sorted by
        // period, then by entry id.
        string sql = $"SELECT D.ID_Poliza, D.Periodo, D.Descripcion, D.Cargo, D.Abono FROM {contabDb}.pol_PolizasD D WHERE D.ID_CuentaContable = @id AND D.Ejercicio = @anio AND D.Periodo >= @del AND D.Periodo <= @al ORDER BY D.Periodo, D.ID_Poliza";

        using var cn = new SqlConnection(cs);
        var res = await cn.QueryAsync(sql, new { id = idCuenta, anio, del = delMes, al = alMes });
        return [.. res];
    }
}
