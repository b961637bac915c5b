/*
 * Serves the accounting report endpoints: a one-month trial balance grouped into three sections
 * with a check that both sides match, and a detailed trial balance over a month range with
 * optional currency conversion and row filters. Both actions follow the same path: validate the
 * query parameters, resolve the active company's database name, map the year to a fiscal-year id,
 * run the query, then fold the rows into totals. A private helper asks the tax authority for a tax
 * invoice's status and never throws.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.Extensions;
using Microsoft.AspNetCore.RateLimiting;
using EnlaceComercialPro.Services.Contabilidad;
using System.Collections.Concurrent;
using Dapper;
using EnlaceComercialPro.Services.Fiscal;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    public partial class ContabilidadReportesController : ControllerBase
    {
        // ══════════════════════════════════════════════════════════════════════
        // BALANZA DE COMPROBACIÓN
        // ══════════════════════════════════════════════════════════════════════

        [HttpGet("balanza")]
        public async Task<IActionResult> Balanza(
            int    mes        = 0,
            int    anio       = 0,
            int    seg1       = 4)
        {
            try
            {
                // An out-of-range month, including the default 0, falls back to the server's
                // current month instead of being rejected.
                if (mes < 1 || mes > 12) mes = DateTime.Now.Month;
                // The year has no fallback, so the default 0 always gets a 400 and callers must
                // send the year.
                if (anio < 2000 || anio > 2100)
                    return BadRequest(new { ok = false, error = "Parámetros inválidos: año fuera de rango." });
                if (seg1 < 1 || seg1 > 9) seg1 = 4;

                // Only the database name is used; every later query and the balance-notice lookup
                // are run against it.
                var (_, dbName) = await EmpresaContableAsync();
                if (!DbNameOk(dbName))
                    return Ok(new { ok = false, error = "No hay empresa configurada. Selecciona una en el panel superior." });

                // A result of zero or below means the year has no fiscal year in that database,
                // which is reported as a normal ok=false response rather than an error.
                int ejercicioId = await ContabilidadQueries.ObtenerEjercicioIdAsync(InstanceConn(), dbName, anio);
                if (ejercicioId <= 0)
                    return Ok(new { ok = false, error = $"No existe el ejercicio {anio} en la contabilidad." });

                var balData = await ContabilidadQueries.ObtenerBalanzaAsync(InstanceConn(), dbName, ejercicioId, mes, seg1);

                // Nombres de cuentas
                var nombreCuenta = await NombresCuentasAsync(dbName);

                // The period profit is fetched separately and later added to the third section's
                // total, so it takes part in the balance check.
                double utilPeriodo = await ContabilidadQueries.ObtenerUtilidadPeriodoAsync(InstanceConn(), dbName, ejercicioId, mes);

                var seccionesMap = new Dictionary<string, double>();
                var seccionesNomb = new Dictionary<string, string>();
                var seccionesTabla = new Dictionary<string, string>();

                // Each row's SaldoFinal is re-signed and then added into a running total keyed by
                // account code.
                foreach (dynamic r in balData)
                {
                    var row = (IDictionary<string, object>)r;
                    string cod  = Convert.ToString(row["Codigo"]);
                    string fija = Convert.ToString(row["CuentaFija"]);
                    double val  = Convert.ToDouble(row["SaldoFinal"]);

                    // The account kind is chosen from substrings of CuentaFija: "Q1" or "Q2" gives
                    // BALANCE, otherwise "R1" gives RESULTADOS, and everything else is
                    // COMPLEMENTARIA.
                    string tipo = fija.Contains("Q1") || fija.Contains("Q2")
                        ? "BALANCE"
                        : (fija.Contains("R1") ? "RESULTADOS" : "COMPLEMENTARIA");

                    bool esBalance = tipo.Contains("BALANCE");
                    // The sign flips when the debit nature disagrees with being a BALANCE row. For
                    // example, val 500 on a BALANCE account that EsDeudora rejects becomes -500,
                    // while the same value on a non-BALANCE account that EsDeudora rejects stays
                    // 500.
                    double saldoJ  = EsDeudora(fija) == esBalance ? val : -val;

                    // A code shorter than two characters is used whole, so the slice never throws.
                    string parte  = cod.Length >= 2 ? cod[..2] : cod;
                    // Codes starting "11" are split by CuentaFija: with "Q2" the group is "1102",
                    // otherwise "1101". For example, code "1105" with fija "Q2" gives "1102", and
                    // code "2101" gives "21".
                    string tabla  = parte.Contains("11")
                        ? (fija.Contains("Q2") ? "1102" : "1101")
                        : parte;

                    // When a code repeats, its balances keep adding up, but the kind and group
                    // recorded for the first row are kept.
                    if (!seccionesMap.ContainsKey(cod))
                    {
                        seccionesMap[cod]  = 0d;
                        seccionesNomb[cod] = tipo;
                        seccionesTabla[cod] = tabla;
                    }
                    seccionesMap[cod] += saldoJ;
                }

                // Each call takes the entries whose recorded kind matches the label and returns
                // their rows together with a total.
                var (actData, actTotal) = ArmarSeccion("BALANCE",      seccionesMap, seccionesNomb, seccionesTabla, nombreCuenta);
                var (pasData, pasTotal) = ArmarSeccion("RESULTADOS",   seccionesMap, seccionesNomb, seccionesTabla, nombreCuenta);
                var (comData, comTotal) = ArmarSeccion("COMPLEMENTARIA", seccionesMap, seccionesNomb, seccionesTabla, nombreCuenta);

                double totalAct = actTotal;
                double totalPas = pasTotal;
                double totalCap = comTotal + utilPeriodo;
                double totalCon = totalPas + totalCap;

                // The notice always covers month 1 through the chosen month, matching a
                // year-to-date balance.
                string aviso = await AvisoSaldosAsync(dbName, anio, ejercicioId, 1, mes);

                return Ok(new
                {
                    ok                = true,
                    avisoSaldos       = aviso,
                    contabDb          = dbName,
                    anio,
                    mes,
                    mesNombre         = Meses[mes],
                    activo            = actData,
                    pasivo            = pasData,
                    capital           = comData,
                    utilidad          = utilPeriodo,
                    sumaActivo        = totalAct,
                    sumaPasivo        = totalPas,
                    sumaCapital       = totalCap,
                    sumaPasivoCapital = totalCon,
                    descuadre         = totalAct - totalCon,
                    cuadra            = Math.Abs(totalAct - totalCon) < 0.001
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en GET /contabilidad-reportes/balanza");
                // Any failure, including database errors, is logged and reported as a 503 with a
                // generic message, so no exception details leave the server.
                return StatusCode(503, new { ok = false, error = "Error interno al generar la balanza." });
            }
        }

        // ══════════════════════════════════════════════════════════════════════
        // BALANZA — REPORTE DETALLADO
        // ══════════════════════════════════════════════════════════════════════

        [HttpGet("balanza-detalle")]
        public async Task<IActionResult> BalanzaDetalle(
            int    mes               = 0,
            int    delMes            = 1,
            int    alMes             = 0,
            int    anio              = 0,
            int    seg1              = 4,
            bool   incluirActivoFijo = false,
            int    nivel             = 99,
            bool   incluirOrden      = false,
            double tipoCambio        = 1,
            string moneda            = "MXN",
            int    filtro            = 0)
        {
            try
            {
                // A valid single month overrides both range ends. For example, mes=5 with delMes=2
                // and alMes=9 queries only month 5.
                if (mes >= 1 && mes <= 12)
                {
                    delMes = mes;
                    alMes  = mes;
                }
                // A missing end month means a one-month range. For example, delMes=3 and alMes=0
                // becomes 3 to 3.
                if (alMes < 1) alMes = delMes;
                if (anio < 2000 || anio > 2100)
                    return BadRequest(new { ok = false, error = "Parámetros inválidos: año fuera de rango." });
                // This runs after the defaults above, so the range is checked in its final form
                // and a reversed range such as 9 to 4 is rejected.
                if (delMes < 1 || delMes > 12 || alMes < 1 || alMes > 12 || alMes < delMes)
                    return BadRequest(new { ok = false, error = "Parámetros inválidos: rango de meses." });
                if (seg1 < 1 || seg1 > 9) seg1 = 4;

                var (_, dbName) = await EmpresaContableAsync();
                if (!DbNameOk(dbName))
                    return Ok(new { ok = false, error = "No hay empresa configurada. Selecciona una en el panel superior." });

                int ejercicioId = await ContabilidadQueries.ObtenerEjercicioIdAsync(InstanceConn(), dbName, anio);
                if (ejercicioId <= 0)
                    return Ok(new { ok = false, error = $"No existe el ejercicio {anio} en la contabilidad." });

                var rows     = await ContabilidadQueries.ObtenerBalanzaDetalladaAsync(
                    InstanceConn(), dbName, ejercicioId, delMes, alMes, nivel, seg1, incluirOrden);
                // The divisor is 1 whenever the currency is MXN or the rate is zero or negative.
                // Otherwise every amount is divided by the rate: tipoCambio 20 with moneda "USD"
                // turns an AcumFinal of 2000 into 100.
                double tc    = tipoCambio > 0 && !moneda.Equals("MXN", StringComparison.OrdinalIgnoreCase)
                    ? tipoCambio : 1d;

                var result = new List<object>();

                double totalIniDeudor   = 0d;
                double totalIniAcreedor = 0d;
                double totalCargos      = 0d;
                double totalAbonos      = 0d;
                double totalFinDeudor   = 0d;
                double totalFinAcreedor = 0d;

                foreach (dynamic r in rows)
                {
                    var row = (IDictionary<string, object>)r;
                    string tipo      = Convert.ToString(row["CuentaFija"]) ?? "";
                    int    afectable = Convert.ToInt32(row["Nivel"]);
                    double ai        = Convert.ToDouble(row["AcumInicial"]) / tc;
                    double td        = Convert.ToDouble(row["Tdebe"])       / tc;
                    double th        = Convert.ToDouble(row["Thaber"])      / tc;
                    double af        = Convert.ToDouble(row["AcumFinal"])   / tc;

                    // The 0.001 threshold treats leftover rounding amounts as zero when deciding
                    // whether a row has movements or balances.
                    bool tieneMov = Math.Abs(td) > 0.001 || Math.Abs(th) > 0.001;
                    bool tieneSld = Math.Abs(af) > 0.001 || Math.Abs(ai) > 0.001;

                    // Filter 1 keeps rows with movements, 2 keeps rows with a final balance, 3
                    // needs both, 4 keeps rows with either movements or any balance, and any other
                    // value keeps every row.
                    bool incluir = filtro switch
                    {
                        1 => tieneMov,
                        2 => Math.Abs(af) > 0.001,
                        3 => tieneMov && Math.Abs(af) > 0.001,
                        4 => tieneMov || tieneSld,
                        _ => true
                    };

                    if (incluir)
                    {
                        // Each balance is placed in a single column: debit-nature accounts fill
                        // the debit side and all others fill the credit side, while the other side
                        // is zero.
                        bool esDeudora = EsDeudora(tipo);
                        double iniD = esDeudora ? ai : 0d;
                        double iniA = esDeudora ? 0d : ai;
                        double finD = esDeudora ? af : 0d;
                        double finA = esDeudora ? 0d : af;

                        // Only rows whose Nivel is 1 go into the totals. Included rows of other
                        // levels still appear in the items list.
                        if (afectable == 1)
                        {
                            totalIniDeudor   += iniD;
                            totalIniAcreedor += iniA;
                            totalCargos      += td;
                            totalAbonos      += th;
                            totalFinDeudor   += finD;
                            totalFinAcreedor += finA;
                        }

                        result.Add(new
                        {
                            Codigo           = row["Codigo"],
                            Nombre           = row["Nombre"],
                            Tipo             = tipo,
                            Afectable        = afectable,
                            Naturaleza       = esDeudora ? "R1" : "Q1",
                            SaldoIniDeudor   = iniD,
                            SaldoIniAcreedor = iniA,
                            Cargos           = td,
                            Abonos           = th,
                            SaldoFinDeudor   = finD,
                            SaldoFinAcreedor = finA
                        });
                    }
                }

                // The notice covers exactly the requested month range, unlike the one-month
                // endpoint, which starts at month 1.
                string aviso = await AvisoSaldosAsync(dbName, anio, ejercicioId, delMes, alMes);

                return Ok(new
                {
                    ok               = true,
                    avisoSaldos      = aviso,
                    contabDb         = dbName,
                    anio,
                    delMes,
                    alMes,
                    periodoTexto     = delMes == alMes ? Meses[delMes] : Meses[delMes] + " - " + Meses[alMes],
                    moneda,
                    tipoCambio       = tc,
                    totalCargos,
                    totalAbonos,
                    totalIniDeudor,
                    totalIniAcreedor,
                    totalFinDeudor,
                    totalFinAcreedor,
                    cuadra           = Math.Abs(totalCargos - totalAbonos) < 0.001,
                    cuadraSaldos     = Math.Abs(totalFinDeudor - totalFinAcreedor) < 0.001,
                    items            = result
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en GET /contabilidad-reportes/balanza-detalle");
                return StatusCode(503, new { ok = false, error = "Error interno al generar la balanza." });
            }
        }

        // ── Consulta el estatus del CFDI ante el SAT (no bloqueante) ──
        private async Task<string[]> ConsultarEstatusFiscalAsync(
            string re, string rr, double tt, string uuid)
        {
            try
            {
                // Outside a request the call runs without cancellation. Inside a request it stops
                // if the client disconnects.
                var ct = HttpContext?.RequestAborted ?? CancellationToken.None;
                // Null arguments are sent as empty strings. The amount is converted from double to
                // decimal, and a value too large for decimal throws, which the catch below
                // absorbs.
                var sat = await _satQr.ObtenerEstatusCfdiAsync(
                    re ?? "", rr ?? "", (decimal)tt, uuid ?? "", ct);
                // The four strings are the state, the cancellable flag, the cancellation status
                // and the validation field, in that order. Callers get the same four empty strings
                // for a null reply as for a failure.
                return sat == null
                    ? new[] { "", "", "", "" }
                    : new[] { sat.Estado, sat.EsCancelable, sat.EstatusCancelacion, sat.ValidacionEfos };
            }
            catch (Exception ex)
            {
                // Every exception, cancellation included, is logged as a warning and turned into
                // empty values, so a status lookup never breaks the caller's response.
                _logger.LogWarning(ex, "SAT status en polizas falló (no bloqueante)");
                return new[] { "", "", "", "" };
            }
        }
    }
}
