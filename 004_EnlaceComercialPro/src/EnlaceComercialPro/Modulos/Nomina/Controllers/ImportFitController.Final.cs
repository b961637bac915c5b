/*
 * What Final (ImportFitController.VistaPreviaFinal.cs) calls and no piece defines, written from those calls and
 * joined to PrenominaDatos, PeriodoNomina and CfdiTimbradoDatos where the step stands there: the
 * period's dates and posted mark, whether it has stamped receipts, the employees by code, the
 * incident types, the concepts by type and number, and the counts of employees with incidents in
 * the period. MovFit and IncFit gain the names Final reads: a movement's concept key is its type
 * and number; an incident from the attendance files carries a quantity (days or hours), never an
 * amount.
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    public partial record MovFit
    {
        public string clave => tipo.ToString();
        public int idTipoMov => numero;
    }

    public partial record IncFit
    {
        public decimal importe => 0m;
        public decimal cantidad => valor;
    }

    private static async Task<(DateTime, DateTime, bool)> RangoPeriodoAsync(SqlConnection cn, int idPeriodo)
    {
        var (inicio, fin, _) = await PrenominaDatos.FechasPeriodoAsync(cn, idPeriodo);
        return (inicio, fin, await Servicios.PeriodoNomina.EstaAfectadoAsync(cn, idPeriodo));
    }

    private static async Task<bool> PeriodoTimbradoAsync(SqlConnection cn, int idPeriodo) =>
        await CfdiTimbradoDatos.TimbradosDelPeriodoAsync(cn, idPeriodo) > 0;

    private static async Task<IEnumerable<(int, string, string)>> EmpleadosAsync(SqlConnection cn) =>
        (await PrenominaDatos.EmpleadosCodigoNombreAsync(cn)).Select(e => (e.Id, (e.Codigo ?? "").Trim(), e.Nombre ?? ""));

    private static Task<IEnumerable<string>> ConceptosIncidenciaAsync(SqlConnection cn) => PrenominaDatos.TiposIncidenciaAsync(cn);

    private static async Task<IEnumerable<(string, int, string)>> ConceptosMovimientoAsync(SqlConnection cn) =>
        (await PrenominaDatos.ConceptosTipoNumeroAsync(cn)).Select(c => (c.Tipo ?? "", c.Numero, c.Nombre ?? ""));

    private static Task<int> ContarEmpleadosEnPeriodoAsync(SqlConnection cn, int idPeriodo, List<int> ids) =>
        PrenominaDatos.IncidenciasDeEmpleadosAsync(cn, idPeriodo, ids);

    private static Task<int> ContarOtrosEmpleadosEnPeriodoAsync(SqlConnection cn, int idPeriodo, List<int> ids) =>
        PrenominaDatos.OtrosEmpleadosConIncidenciasAsync(cn, idPeriodo, ids);
}
