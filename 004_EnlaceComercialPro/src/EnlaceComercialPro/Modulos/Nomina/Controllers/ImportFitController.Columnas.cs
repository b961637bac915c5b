/*
 * ColumnasAsync, which PeriodoCierre (ImportFitController.Restaurar.cs) calls and no piece defines,
 * written from those calls: the column names of a table, read from the catalogue with the table's
 * name as a parameter, on the caller's connection and transaction.
 */
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private static async Task<List<string>> ColumnasAsync(SqlConnection cn, string tabla, SqlTransaction? tx) =>
        (await cn.QueryAsync<string>("SELECT c.name FROM sys.columns c WHERE c.object_id = OBJECT_ID(@t) ORDER BY c.column_id", new { t = tabla }, tx)).ToList();
}
