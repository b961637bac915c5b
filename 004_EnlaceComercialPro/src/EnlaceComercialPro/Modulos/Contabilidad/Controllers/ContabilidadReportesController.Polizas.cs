/*
 * Checks the authority status of one fiscal year's invoices and returns each invoice with summary
 * counts. The query values are validated first. Then the accounting database and a second database
 * name are resolved and the invoice list is loaded, either capped by the query or cut down in
 * memory. Each item is classified concurrently through EstadoPoliza. A sequential pass then counts
 * the results and, only when actualizar is set and the caller's role allowed it, updates the
 * mismatched records one at a time.
 */
using System.Data;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

public partial class ContabilidadReportesController : Microsoft.AspNetCore.Mvc.ControllerBase
{
    /// <summary>
    /// Verifica el estado de los CFDIs del ejercicio y marca los de emisores en EFOS y los que no coinciden con el
    /// estado registrado; con <paramref name="actualizar"/> actualiza esos registros.
    /// </summary>
    [Microsoft.AspNetCore.Mvc.HttpGet("polizas")]
    public async System.Threading.Tasks.Task<Microsoft.AspNetCore.Mvc.IActionResult> Polizas([Microsoft.AspNetCore.Mvc.FromQuery] int anio = 0, [Microsoft.AspNetCore.Mvc.FromQuery] int mes = 0, [Microsoft.AspNetCore.Mvc.FromQuery] int tope = 0, [Microsoft.AspNetCore.Mvc.FromQuery] bool actualizar = false, [Microsoft.AspNetCore.Mvc.FromQuery] string? alcance = null)
    {
        try
        {
            // A year outside the configured bounds is rejected before any database work.
            if (anio < (int)nsh.dltr(5385) || anio > (int)nsh.dltr(5501)) return this.BadRequest(new { ok = false, error = nsj.dltz(29722) });
            // A tope below 1 or above the upper limit is replaced by a default instead of being
            // rejected.
            if (tope < 1 || tope > (int)nsh.dltr(5460)) tope = (int)nsh.dltr(5367);
            // Updates need one of three roles; reading does not.
            if (actualizar && !User.IsInRole(nsj.dltz(3182)) && !User.IsInRole(nsj.dltz(3184)) && !User.IsInRole(nsj.dltz(3183)))
                return StatusCode((int)nsh.dltr(5350), new { ok = false, error = nsj.dltz(29782) });
            var (instance, dbName) = await EmpresaContableAsync();
            // Configuration problems return 200 with ok false, unlike the validation failure
            // above.
            if (!DbNameOk(dbName)) return this.Ok(new { ok = false, error = nsj.dltz(29723) });
            var instanceConn = InstanceConn();
            var pointAccount = await Despacho.TextoPorCadenaConexionAsync(instanceConn, instance, 3);
            if (!DbNameOk(pointAccount)) return this.Ok(new { ok = false, error = nsj.dltz(29783) });
            int anchoAntes = 0;
            List<object> items;
            // When alcance matches, CfdisEjercicioTotalAsync counts the universe and CfdisDelEjercicioAsync applies tope in the query.
            // Otherwise CfdisContabilizadosAsync loads everything and the list is trimmed below.
            if (Despacho.TextosIguales(alcance, nsj.dltz(22329), System.StringComparison.OrdinalIgnoreCase, 0))
            {
                int num = await Despacho.CfdisEjercicioTotalAsync(instanceConn, pointAccount, instance, anio, 0); anchoAntes = num;
                items = await Despacho.CfdisDelEjercicioAsync(instanceConn, pointAccount, instance, anio, tope, 0);
            }
            else
            {
                items = await Despacho.CfdisContabilizadosAsync(instanceConn, dbName, pointAccount, anio, 1);
                anchoAntes = items.Count;
                if (items.Count > tope) items = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Take(items, tope));
            }
            // For example, a universe of 1200 with 500 items kept sets topeAlcanzado to true.
            bool recortado = anchoAntes > items.Count;
            // One semaphore with eight slots is handed to every EstadoPoliza call, so all calls
            // share it.
            var sem = new System.Threading.SemaphoreSlim(8);
            // WhenAll keeps the order of items, so each result lines up with its source item.
            var clasificadas = await System.Threading.Tasks.Task.WhenAll(System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(items, item => EstadoPoliza(item, sem))));
            int cnt_canceladoHist = 0, cnt_canceladoManual = 0, cnt_colgadoManual = 0, cnt_normal = 0, cnt_manual = 0, cnt_conCfdi = 0;
            var itemsOut = new System.Collections.Generic.List<object>();
            var array = clasificadas;
            for (int i = 0; i < array.Length; i++)
            {
                var (d, estado, estadoCancel, esCancelable, efos) = (array[i].d, array[i].estado, array[i].estatusCancel, array[i].esCancelable, array[i].efos);
                string s = Despacho.TextoDeObjeto(d[nsj.dltz(9341)], 1);
                var cfdis = d[nsj.dltz(29784)];
                string archRaw = Despacho.TextoDeObjeto(cfdis, 1);
                // The same text is compared against the authority status and against the start of
                // the recorded value. A match on the first but not the second is a discrepancy.
                bool canceladoHist = estado.Equals(nsj.dltz(11243), System.StringComparison.OrdinalIgnoreCase);
                bool trasMigr = archRaw.StartsWith(nsj.dltz(11243), System.StringComparison.OrdinalIgnoreCase);
                bool reuso = Despacho.TextosDistintos(efos, nsj.dltz(29785), 1) || Despacho.TextosDistintos(efos, nsj.dltz(29786), 1);
                bool canceladoManual = canceladoHist && !trasMigr;
                // Each item lands in exactly one of these three counters. They are reported as
                // cancelados, vigentes and noEncontrados respectively.
                if (canceladoHist) cnt_canceladoHist++;
                else if (estado.Equals(nsj.dltz(3849), System.StringComparison.OrdinalIgnoreCase)) cnt_manual++;
                else cnt_normal++;
                if (reuso) cnt_conCfdi++;
                if (canceladoManual) cnt_colgadoManual++;
                // A failed update is logged and skipped, so the remaining items are still
                // processed and actualizados counts only what MarcarCanceladoEnAddAsync returned.
                if (canceladoManual && actualizar)
                {
                    try { cnt_canceladoManual += await Despacho.MarcarCanceladoEnAddAsync(instanceConn, pointAccount, s, 0); }
                    catch (System.Exception ex)
                    {
                        Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(29787), System.Array.Empty<object>(), 0);
                    }
                }
                itemsOut.Add(new
                {
                    uuid = s,
                    serie = d[nsj.dltz(9704)],
                    folio = d[nsj.dltz(3085)],
                    emisor = d[nsj.dltz(9678)],
                    estadoSat = estado,
                    esCancelable,
                    estatusCancel = estadoCancel,
                    efos,
                    esEfos = reuso,
                    estadoAdd = Despacho.ReglaTexto(archRaw, 0) ? nsj.dltz(29788) : archRaw,
                    discrepancia = canceladoManual
                });
            }
            // mes is not used to filter the data here. It is only echoed back and, when in range,
            // used to look up a name in Meses.
            return this.Ok(new
            {
                ok = true,
                contabDb = dbName,
                anio,
                mes,
                mesNombre = mes >= 1 && mes <= (int)nsh.dltr(29) ? Meses[mes] : "",
                alcance,
                totalUniverso = anchoAntes,
                topeAlcanzado = recortado,
                total = itemsOut.Count,
                vigentes = cnt_manual,
                cancelados = cnt_canceladoHist,
                noEncontrados = cnt_normal,
                enEfos = cnt_conCfdi,
                discrepancias = cnt_colgadoManual,
                actualizados = cnt_canceladoManual,
                resultados = itemsOut
            });
        }
        catch (System.Exception ex)
        {
            // Any unexpected failure is logged and answered with a generic error status.
            Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(29789), System.Array.Empty<object>(), 3);
            return StatusCode((int)nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) });
        }
    }
}
