/*
 * Removes a pay period's imported time-clock data and computes FIT incidences and payments from a
 * closure and its sent sibling closures. The removal refuses calculated or signed periods, then
 * clears attendance, workday, payments, incidences and calendar rows and resets the calculated
 * flag inside one transaction, so any early exit rolls back every delete. The calculation reads
 * integer parameters, builds the payment-type rules and maps the combined result into FIT records.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using static EnlaceComercialPro.Modulos.Nomina.Servicios.CierresCombinados;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers
{
    /// <summary>Importacion FIT: a partir de los ficheros de salida de las terminales, calcula
    /// INCIDENCIAS y los MOVIMIENTOS (PAGO_RAP) de un periodo.</summary>
    public partial class ImportFitController : Controller
    {
        [Microsoft.AspNetCore.Mvc.HttpPost("procesar/{idPeriodo:int}")]
        public async Task<IActionResult> Procesar(int idPeriodo)
        {
            // The tenant must be resolved before T.Resolved is read and before any connection is
            // opened.
            await AsegurarTenantAsync();
            if (!T.Resolved) return BadRequest(new { error = "Empresa no resuelta." });
            if (idPeriodo <= 0) return BadRequest(new { error = "Periodo no indicado." });

            using var cn = Cpq();
            await cn.OpenAsync();
            // Both locks are checked before the transaction starts, so a locked period returns
            // without opening one.
            if (await NominaProteccion.BloqueoCalculado(cn, idPeriodo)) return BadRequest(new { error = "Periodo ya calculado: desbloquéalo antes de importar." });
            if (await Libro.PeriodoFirmado(cn, idPeriodo, null)) return BadRequest(new { error = "Periodo cerrado: firmado, no admite importar." });

            using var tran = (Microsoft.Data.SqlClient.SqlTransaction)await cn.BeginTransactionAsync();
            if (!await NominaAsistencia.AsegurarPoliticaAsync(cn, tran, idPeriodo))
            {
                tran.Rollback();
                return BadRequest(new { error = "Perfil de turno (POLITICA_ASISTENCIA) no disponible/no migrado." });
            }
            // Repeats the signed check through the transaction, so the deletes only go ahead if
            // the period is still unsigned when read inside it.
            if (await Libro.PeriodoFirmado(cn, idPeriodo, tran))
            {
                tran.Rollback();
                return BadRequest(new { error = "Periodo cerrado: firmado, no admite importar." });
            }
            var asistenciaBorrada = await NominaAsistencia.VaciarAsync(cn, tran, idPeriodo);
            // Aborts only when attendance rows remain and nothing was removed. For example, if
            // VaciarAsync returns 0 while HayDatosAsync finds rows, the transaction rolls back. If
            // some rows were removed, it continues.
            if (await NominaAsistencia.HayDatosAsync(cn, "ASISTENCIA", idPeriodo, tran) && asistenciaBorrada == 0)
            {
                tran.Rollback();
                return BadRequest(new { error = "No se ha podido limpiar la asistencia previa: se aborta para no añadir a una importación anterior." });
            }
            await NominaIntegracion.VaciarJornadaAsync(cn, tran, idPeriodo);
            var movimientosBorrados = await NominaIntegracion.BorrarMovimientosAsync(cn, tran, idPeriodo);
            var incidenciasBorradas = await NominaIntegracion.BorrarIncidenciasAsync(cn, tran, idPeriodo);
            // The reported incidence count is the sum of both incidence deletes.
            incidenciasBorradas += await NominaIntegracion.BorrarIncidenciasIntegracionAsync(cn, tran, idPeriodo);
            await NominaIntegracion.BorrarCalendarioIntegracionAsync(cn, tran, idPeriodo);
            // Clearing the calculated flag inside the same transaction keeps it consistent with
            // the deleted data.
            await NominaProteccion.DesmarcarCalculadoAsync(cn, tran, idPeriodo);
            tran.Commit();
            // Logged only after commit, so a rolled-back attempt leaves no entry.
            Bitacora("ImportFit.Borrar", idPeriodo, $"{movimientosBorrados} movimientos, {incidenciasBorradas} incidencias borradas");
            return Json(new { ok = true, movimientosBorrados, incidenciasBorradas, reversible = true, restaurarEn = "/nomina/importar-fit" });
        }

        /// <summary>
        /// Returns incidences, payments, warnings and the number of combined closures.
        /// </summary>
        private async Task<(List<IncFit>, List<MovFit>, List<string>, int)> CalcularFitAsync(ImportacionFila cierre)
        {
            using var cn = Ecp();
            var parametros = await NominaParametros.ListarAsync(cn);
            var cfg = parametros.ToDictionary(x => x.Item1, x => x.Item2);
            // Falls back to the default when a key is missing or its value isn't an integer. For
            // example, MINUTOS_TOLERANCIA set to "abc" yields 0.
            int Param(string clave, int porDefecto) => cfg.TryGetValue(clave, out var v) && int.TryParse(v, out var n) ? n : porDefecto;

            var tipoPrincipal = Param("PAGO_RAP", 15);
            // With no parameters stored, tipos is {15, 16}. PAGO_RAP_EXTRA is added only when it
            // is positive.
            var tipos = new List<int> { tipoPrincipal, Param("PAGO_RAP_HERMANO", 16) };
            var tipoExtra = Param("PAGO_RAP_EXTRA", 0);
            if (tipoExtra > 0) tipos.Add(tipoExtra);

            // Sibling closures are matched on the closure's NominaDb, Ejercicio, PeriodoNumero and
            // IdTipoPeriodo.
            var enviados = await AsistenciaLecturaDatos.CierresHermanosEnviadosAsync<ImportacionFila>(cn, cierre.Id, cierre.NominaDb, cierre.Ejercicio, cierre.PeriodoNumero, cierre.IdTipoPeriodo);
            var resultado = Combinar(
                ParteDe(cierre),
                enviados.Select(ParteDe),
                new Reglas(tipos, tipoPrincipal, Param("MINUTOS_TOLERANCIA", 0)));

            return (
                resultado.Incidencias.Select(i => new IncFit(i.Codigo, i.Tipo, i.Valor, i.Fecha)).ToList(),
                resultado.Pagos.Select(p => new MovFit(p.Codigo, p.Numero, p.Tipo, p.Importe)).ToList(),
                resultado.Avisos,
                resultado.Combinados.Count);
        }
    }
}
