/*
 * Builds a JSON preview of importing a weekly attendance close into its payroll period. It first
 * validates the close, then opens one connection that the period, employee and concept lookups
 * share. It merges the close's incidents and bonus movements with CombinarConHermanosAsync and
 * gives each employee code one row listing its items and whether each matches a known concept. A
 * summary counts the gaps. Any exception is logged and becomes a generic 500 response.
 */
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Security;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
	[HttpPost("final/{idCierre:int}")]
	public async Task<IActionResult> Final(int idCierre)
	{
		try
		{
			var (cierre, error) = await ValidarCierreAsync(idCierre);
			// A non-null error is already an action result, so it is returned unchanged.
			if (error != null)
			{
				return error;
			}
			using SqlConnection cxn = CrearConexion();
			await cxn.OpenAsync();
			var (periodoId, err) = await PeriodoDeCierreAsync(cxn, cierre);
			// This helper returns a message string instead, so it is wrapped in a 400 response.
			if (err != null)
			{
				return BadRequest(new { mensaje = err });
			}
			(DateTime inicio, DateTime fin, bool afectado) = await RangoPeriodoAsync(cxn, periodoId);
			bool timbrado = await PeriodoTimbradoAsync(cxn, periodoId);
			var (incs, movs, avisos, conOtroCentro) = await CombinarConHermanosAsync(cierre);
			List<string> codigos = CodigosDelCierre(cierre.Resumen);
			// Duplicate employee codes keep their first row, and keys compare case-sensitively
			// because no comparer is given.
			Dictionary<string, (int Id, string Codigo, string Nombre)> emp = (await EmpleadosAsync(cxn))
				.GroupBy(x => x.Item2)
				.ToDictionary(g => g.Key, g => g.First());
			// Concept names are trimmed and compared ignoring case, with null stored as empty.
			HashSet<string> incOk = (await ConceptosIncidenciaAsync(cxn)).Select((string x) => (x ?? "").Trim()).ToHashSet(StringComparer.OrdinalIgnoreCase);
			// Descriptions are keyed by the trimmed clave plus the movement type id, and the first
			// description wins on duplicates.
			Dictionary<(string, int), string> conDesc = (await ConceptosMovimientoAsync(cxn))
				.GroupBy(x => (x.Item1.Trim(), x.Item2))
				.ToDictionary(g => g.Key, g => g.First().Item3);
			// Only codes found in emp become ids; with none, the count query is skipped and dias
			// stays 0.
			List<int> list = codigos.Where((string c) => emp.ContainsKey(c)).Select((string c) => emp[c].Id).ToList();
			int dias;
			if (list.Count != 0)
			{
				dias = await ContarEmpleadosEnPeriodoAsync(cxn, periodoId, list);
			}
			else
			{
				dias = 0;
			}
			int imssAgregados = dias;
			int otros = await ContarOtrosEmpleadosEnPeriodoAsync(cxn, periodoId, list);
			// Union keeps codes that differ only in case as separate rows; a code missing from emp
			// still gets a row with existe false.
			var list2 = codigos.Union(incs.Select((ImportFitController.IncFit i) => i.codigo))
				.Union(movs.Select((ImportFitController.MovFit m) => m.codigo))
				.Distinct()
				.OrderBy((string x) => x)
				.Select((string codigo) =>
				{
					(int Id, string Codigo, string Nombre) e = default;
					// A null code is checked first because Dictionary.TryGetValue throws on a null
					// key.
					bool existe = codigo != null && emp.TryGetValue(codigo, out e);
					// An item with importe 0 and cantidad 3 shows valor 3 with tipo "cantidad";
					// importe 150.5 shows valor 150.5 with tipo "importe".
					var incidencias = incs
						.Where((ImportFitController.IncFit i) => string.Equals(i.codigo, codigo, StringComparison.OrdinalIgnoreCase))
						.Select((ImportFitController.IncFit i) => new
						{
							concepto = i.nombre,
							valor = (i.importe != 0m) ? i.importe : i.cantidad,
							tipo = (i.importe != 0m) ? "importe" : "cantidad",
							aplica = incOk.Contains(i.nombre ?? "")
						})
						.ToList();
					var movimientos = movs
						.Where((ImportFitController.MovFit m) => string.Equals(m.codigo, codigo, StringComparison.OrdinalIgnoreCase))
						.Select((ImportFitController.MovFit m) =>
						{
							// On a miss, descripcion stays null, and that null is what sets aplica
							// to false.
							conDesc.TryGetValue((m.clave, m.idTipoMov), out string descripcion);
							return new
							{
								clave = m.clave,
								descripcion = descripcion,
								importe = m.importe,
								aplica = descripcion != null
							};
						})
						.ToList();
					return new
					{
						codigo,
						nombre = existe ? e.Nombre : null,
						existe,
						incidencias,
						movimientos
					};
				})
				.ToList();
			// sinTipo counts distinct unmatched incident names, while sinConcepto counts every
			// unmatched movement row.
			return Json(new
			{
				cierre = new
				{
					cierre.Id,
					cierre.Planta,
					lunes = cierre.FechaInicio.ToString("yyyy-MM-dd"),
					domingo = cierre.FechaFin.ToString("yyyy-MM-dd"),
					enviadoEl = cierre.EnviadoNominaEl,
					enviadoPor = cierre.EnviadoNominaPor
				},
				nomina = T.Db,
				periodo = new
				{
					idPeriodo = periodoId,
					numero = cierre.PeriodoNumero,
					ejercicio = cierre.Ejercicio,
					inicio = inicio.ToString("yyyy-MM-dd"),
					fin = fin.ToString("yyyy-MM-dd"),
					afectado = afectado,
					timbrado = timbrado
				},
				empleados = list2,
				resumen = new
				{
					empleados = list2.Count,
					conIncidencias = list2.Count(x => x.incidencias.Count > 0),
					incidencias = incs.Count,
					bonos = movs.Count,
					sinEmpleado = list2.Count(x => !x.existe),
					sinTipo = incs.Select((ImportFitController.IncFit i) => i.nombre).Distinct()
						.Count((string n) => !incOk.Contains(n)),
					sinConcepto = movs.Count((ImportFitController.MovFit m) => !conDesc.ContainsKey((m.clave, m.idTipoMov))),
					yaEnPeriodo = imssAgregados,
					otrosEmpleadosEnPeriodo = otros,
					conOtroCentro = conOtroCentro
				},
				avisos = avisos
			});
		}
		catch (Exception ex)
		{
			// Exception details go only to the log; the client sees the fixed message.
			Log().LogError(ex, "Error al preparar la importación de incidencias.");
			return StatusCode(500, new { mensaje = "No se pudo preparar la importación." });
		}
	}
}
