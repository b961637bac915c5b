/*
 * What the period import of the SynoBex piece (Index: FIT movement and incident files into one
 * period) calls and no piece defines, written from those calls and joined to PrenominaDatos and
 * ImportFitDatos: the employee, concept and incident-type catalogues in the shape Index reads, the
 * open-period check, the table preparation (ImportFitSql, not in the source), clearing the import,
 * the two writes and
 * the employees whose net is negative.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private static async Task<IEnumerable<dynamic>> EmpleadosCatalogoAsync(SqlConnection cn) =>
        (await PrenominaDatos.EmpleadosCodigoAsync(cn)).Select(x => (dynamic)new { CodigoEmpleado = x.Codigo ?? "", IdEmpleado = x.Id });

    private static async Task<IEnumerable<dynamic>> IncidenciaCatalogoAsync(SqlConnection cn) =>
        (await PrenominaDatos.ConceptosIdTipoNumeroAsync(cn)).Select(x => (dynamic)new { TipoIncidencia = x.Tipo ?? "", NumeroIncidencia = x.Numero, IdTipoIncidenciaNomina = x.Id });

    private static async Task<IEnumerable<dynamic>> TipoIncidenciaCatalogoAsync(SqlConnection cn) =>
        (await PrenominaDatos.TiposIncidenciaIdDescripcionAsync(cn)).Select(x => (dynamic)new { Nombre = x.Descripcion, IdTipoIncidenciaNomina = x.Id });

    private static Task<bool> PeriodoEditableAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) =>
        ImportFitDatos.PeriodoAbiertoAsync(cn, tx, idPeriodo);

    private static Task PrepararTablasAsync(SqlConnection cn, int idPeriodo, SqlTransaction tx) =>
        cn.ExecuteAsync(ImportFitSql.PrepararTablas, new { p = idPeriodo }, tx);

    private static Task LimpiarImportadoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) =>
        PrenominaDatos.LimpiarImportadoAsync(cn, tx, idPeriodo);

    private static Task GuardarMovimientoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, decimal importe) =>
        PrenominaDatos.SumarMovimientoFitAsync(cn, tx, idPeriodo, idEmpleado, idConcepto, importe);

    private static Task GuardarIncidenciaAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int idEmpleado, int idTipo, DateTime fecha, decimal valor) =>
        PrenominaDatos.InsertarIncidenciaFitAsync(cn, tx, idPeriodo, idEmpleado, idTipo, fecha, valor);

    /// <summary>Empleados con neto (suma de MovimientoFit) negativo en el periodo: código, nombre y neto.</summary>
    private static async Task<IEnumerable<dynamic>> NetoNegativoAsync(SqlConnection cn, int idPeriodo)
    {
        var codigos = (await PrenominaDatos.EmpleadosCodigoAsync(cn)).GroupBy(x => x.Id).ToDictionary(g => g.Key, g => g.First().Codigo ?? "");
        return (await PrenominaDatos.NetosNegativosAsync(cn, idPeriodo))
            .Where(r => Convert.ToDecimal(r.Importe ?? 0m) < 0m)
            .Select(r => (dynamic)new
            {
                CodigoEmpleado = codigos.TryGetValue((int)r.Empleado_Id, out string? c) ? c : "",
                Nombre = (string)(r.Nombre ?? ""),
                Neto = Convert.ToDecimal(r.Importe),
            })
            .ToList();
    }
}
