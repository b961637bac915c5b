/*
 * Builds one JSON diagnosis of a month's imbalance for a fiscal year. It validates the query,
 * finds the company's accounting database and fiscal year, and reads the total gap and its opening
 * part. It then gathers breakdowns one after another: sections, unbalanced vouchers, drifting
 * accounts, a year-by-year opening history, the year the gap first appeared, and the responsible
 * account's history. Each later step feeds on values set by an earlier one. Every breakdown except
 * the section one runs in its own try/catch, so a failed query only leaves that list empty or
 * partial.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

public partial class ContabilidadReportesController
{
    [HttpGet("dashboard-cfo")]
    public async Task<IActionResult> DashboardCfo([FromQuery] int mes = 0, [FromQuery] int anio = 0, [FromQuery] int seg1 = 0)
    {
        try
        {
            // An out-of-range month falls back to the current month. The year gets no fallback:
            // its default of 0 fails the range check, so the request must supply it.
            if (mes < 1 || mes > 12)
                mes = DateTime.Now.Month;
            if (anio < 2000 || anio > 2100)
                return BadRequest(new { ok = false, error = "[29722]" });
            // A seg1 value outside 1..51, including the default 0, becomes 4 before it is passed
            // to the drift query.
            if (seg1 < 1 || seg1 > 51)
                seg1 = 4;

            var (_, contabDb) = await EmpresaContableAsync();
            if (!DbNameOk(contabDb))
                return Ok(new { ok = false, error = "[29723]" });

            var conn = InstanceConn();
            // Turns the calendar year into a fiscal-year key; zero or less means none was found.
            // That case returns 200 with ok=false rather than an error status.
            int ejercicio = await ResolverEjercicioAsync(conn, contabDb, anio);
            if (ejercicio <= 0)
                return Ok(new { ok = false, error = $"[29278]{anio}[29724]" });

            var (apertura, descuadre) = await SaldosDescuadreAsync(conn, contabDb, ejercicio, mes);
            // The gap splits into what was carried in at opening and what the month's movements
            // added. For example, descuadre 150 and apertura 100 give movimientos 50.
            double movimientos = descuadre - apertura;

            var secciones = new List<object>();
            foreach (var row in await DescuadrePorSeccionAsync(conn, contabDb, ejercicio, mes))
            {
                var r = (IDictionary<string, object>)row;
                secciones.Add(new
                {
                    seccion = r["[16520]"],
                    apertura = Convert.ToDouble(r["[29725]"]),
                    final = Convert.ToDouble(r["[29726]"])
                });
            }

            var polizas = new List<object>();
            int totalPolizasDescuadradas = 0;
            try
            {
                // This query is given the calendar year, while the other breakdowns are given the
                // resolved fiscal-year key.
                foreach (var row in await PolizasDescuadradasAsync(conn, contabDb, anio, mes))
                {
                    var r = (IDictionary<string, object>)row;
                    double cargos = Convert.ToDouble(r["[4473]"]);
                    double abonos = Convert.ToDouble(r["[4471]"]);
                    polizas.Add(new
                    {
                        tipo = r["[29727]"],
                        folio = r["[3085]"],
                        periodo = r["[29250]"],
                        fecha = r["[6092]"],
                        concepto = r["[9870]"],
                        cargos,
                        abonos,
                        dif = cargos - abonos
                    });
                }
                // The count is set only after the whole loop finishes. If reading fails partway,
                // the total stays 0 even though polizas may already hold rows.
                totalPolizasDescuadradas = polizas.Count;
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[29728]");
            }

            var drift = new List<object>();
            try
            {
                foreach (var row in await DriftCuentasAsync(conn, contabDb, ejercicio, mes, seg1))
                {
                    var r = (IDictionary<string, object>)row;
                    drift.Add(new
                    {
                        codigo = r["[10877]"],
                        nombre = r["[6437]"],
                        saldoCuenta = Convert.ToDouble(r["[29729]"]),
                        sumaHijos = Convert.ToDouble(r["[29730]"]),
                        dif = Convert.ToDouble(r["[29731]"])
                    });
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[29732]");
            }

            var rastreo = new List<object>();
            string origenEjercicio = "";
            string diagnostico = "";
            double aperturaOrigen = 0;
            try
            {
                // Each entry is {year, opening, closing}, kept in the order the query returns
                // them, because the origin search below walks them in that order.
                var historial = new List<double[]>();
                foreach (var row in await HistorialAperturasAsync(conn, contabDb))
                {
                    var r = (IDictionary<string, object>)row;
                    historial.Add(new double[]
                    {
                        Convert.ToInt32(r["[22469]"]),
                        Convert.ToDouble(r["[29725]"]),
                        Convert.ToDouble(r["[6708]"])
                    });
                }

                // Starts at 0, so the first year counts as following a zero closing.
                double cierrePrevio = 0;
                bool encontrado = false;
                foreach (var h in historial)
                {
                    // The origin is the first year whose opening is non-zero while the previous
                    // closing was zero, both within 0.01. For example, 2019 (opening 0, closing 0)
                    // then 2020 (opening 250) marks 2020 with incremento 250. If 2019 had closed
                    // at 5, 2020 would not qualify.
                    bool esOrigen = !encontrado && Math.Abs(h[1]) > 0.01 && Math.Abs(cierrePrevio) < 0.01;
                    rastreo.Add(new
                    {
                        anio = (int)h[0],
                        apertura = h[1],
                        cierre = h[2],
                        incremento = h[1] - cierrePrevio,
                        esOrigen
                    });
                    if (esOrigen)
                    {
                        origenEjercicio = ((int)h[0]).ToString();
                        aperturaOrigen = h[1];
                        encontrado = true;
                    }
                    cierrePrevio = h[2];
                }

                // A found origin year takes priority. Otherwise the message depends only on
                // whether the total gap exceeds 0.01.
                if (!string.IsNullOrEmpty(origenEjercicio))
                    diagnostico = $"[29733]{origenEjercicio}[29734]{origenEjercicio}[8915]";
                else if (Math.Abs(descuadre) > 0.01)
                    diagnostico = "[29735]";
                else
                    diagnostico = "[29736]";
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[29737]");
            }

            var cuentasOrigen = new List<object>();
            string culpableCodigo = "";
            string culpableNombre = "";
            // Runs only when an origin year was found, because an empty origenEjercicio fails the
            // parse.
            if (int.TryParse(origenEjercicio, out int anioOrigen))
            {
                try
                {
                    foreach (var row in await CuentasOrigenAsync(conn, contabDb, anioOrigen))
                    {
                        var r = (IDictionary<string, object>)row;
                        double difFirmada = Convert.ToDouble(r["[29738]"]);
                        // An account is flagged when its signed difference is within 1.0 of the
                        // origin year's opening. For example, an opening of 250 and difFirmada of
                        // 249.5 match. The tolerance is wider than the 0.01 used elsewhere.
                        bool culpable = Math.Abs(difFirmada - aperturaOrigen) < 1.0;
                        // If several accounts match, each appends its own sentence to diagnostico,
                        // but the code and name of the last match win.
                        if (culpable)
                        {
                            culpableCodigo = Convert.ToString(r["[10877]"]);
                            culpableNombre = Convert.ToString(r["[6437]"]);
                            diagnostico += $"[29739]{r["[10877]"]}[2555]{r["[6437]"]}[29740]{Convert.ToDouble(r["[29741]"]):[3048]}[29742]{anioOrigen - 1}[29743]{Convert.ToDouble(r["[29744]"]):[3048]}[29745]{anioOrigen}[29746]{Convert.ToDouble(r["[29731]"]):[3048]}[29747]";
                        }
                        cuentasOrigen.Add(new
                        {
                            codigo = r["[10877]"],
                            nombre = r["[6437]"],
                            tipo = r["[6345]"],
                            aperturaOrigen = Convert.ToDouble(r["[29744]"]),
                            cierrePrevio = Convert.ToDouble(r["[29741]"]),
                            dif = Convert.ToDouble(r["[29731]"]),
                            difFirmada,
                            culpable
                        });
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "[29748]");
                }
            }

            var culpableHistorial = new List<object>();
            if (!string.IsNullOrEmpty(culpableCodigo))
            {
                try
                {
                    double cierrePrevio = 0;
                    bool primero = true;
                    foreach (var row in await HistorialCuentaAsync(conn, contabDb, culpableCodigo))
                    {
                        var r = (IDictionary<string, object>)row;
                        double aperturaAnio = Convert.ToDouble(r["[29725]"]);
                        double cierreAnio = Convert.ToDouble(r["[6708]"]);
                        // A break means the year opened at a value more than 0.01 away from the
                        // previous year's closing. The first row has no predecessor, so it never
                        // breaks and its jump is 0.
                        bool rompio = !primero && Math.Abs(aperturaAnio - cierrePrevio) > 0.01;
                        culpableHistorial.Add(new
                        {
                            anio = Convert.ToInt32(r["[22469]"]),
                            apertura = aperturaAnio,
                            cierre = cierreAnio,
                            saltoTraspaso = primero ? 0.0 : aperturaAnio - cierrePrevio,
                            rompio
                        });
                        cierrePrevio = cierreAnio;
                        primero = false;
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "[29749]");
                }
            }

            // Classifies the gap in three ways: balanced if it is under 0.01, otherwise carried in
            // when the opening is at least as large in magnitude as the movements, otherwise
            // caused by the movements. With apertura 100 and movimientos 50 it falls in the middle
            // branch.
            string origen = Math.Abs(descuadre) < 0.01
                ? "[29752]"
                : Math.Abs(apertura) >= Math.Abs(movimientos) ? "[29751]" : "[29750]";

            return Ok(new
            {
                ok = true,
                contabDb,
                anio,
                mes,
                mesNombre = Meses[mes],
                descuadre,
                apertura,
                movimientos,
                cuadra = Math.Abs(descuadre) < 0.01,
                origen,
                rastreo,
                origenEjercicio,
                diagnostico,
                cuentasOrigen,
                culpableCodigo,
                culpableNombre,
                culpableHistorial,
                secciones,
                polizas,
                totalPolizasDescuadradas,
                drift,
                totalDrift = drift.Count
            });
        }
        catch (Exception ex)
        {
            // Only failures outside the per-section try blocks reach here, such as resolving the
            // database or year, the main balances, or the section breakdown. They end in a 500
            // response.
            _logger.LogError(ex, "[29753]");
            return StatusCode(500, new { ok = false, error = "[13002]" });
        }
    }
}
