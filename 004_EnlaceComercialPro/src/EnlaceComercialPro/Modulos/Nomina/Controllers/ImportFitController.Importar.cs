/*
 * The names under which Importar (ImportFitController.ImportarCierre.cs) calls the steps the other pieces of
 * this controller already do: the close's employee codes (FilasDelCierre), the payroll period of
 * the close (VerificarPeriodoEditableAsync, CalculoPrevio), the close combined with its sent siblings
 * (CalcularFitAsync, BorrarImportacion) and the incapacity cards of the close (AplicarIncapacidadesAsync, Incapacidades).
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private static List<string> CodigosDelCierre(string? resumen) => FilasDelCierre(resumen).Values.Distinct().ToList();

    private Task<(int, string?)> PeriodoDeCierreAsync(SqlConnection cn, ImportacionFila cierre) => VerificarPeriodoEditableAsync(cierre, cn);

    private Task<(List<IncFit>, List<MovFit>, List<string>, int)> CombinarConHermanosAsync(ImportacionFila cierre) => CalcularFitAsync(cierre);

    private Task<(HashSet<(int ExtRef, DateTime Fecha)>, List<string>, List<(int Id, int NominaReg, bool Aplicado)>)> TarjetasIncapacidadAsync(
        SqlConnection cn, SqlTransaction tx, ImportacionFila cierre, Dictionary<string, int> empMap, int idPeriodo) =>
        AplicarIncapacidadesAsync(cierre, cn, tx, empMap, idPeriodo);
}
