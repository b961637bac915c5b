/*
 * Serves read-only accounting reports as JSON, each answering with an ok flag and either data or
 * an error message. Every endpoint resolves the accounting company's database first, then the
 * fiscal-year code (ej) for the requested year, and passes both with a fresh InstanceConn()
 * connection to query helpers that return rows as dictionaries. The ledger detail keeps one
 * running balance across the ordered movements. The imbalance check compares the sum of charges
 * with the sum of credits for a period range and turns any failure into a null result.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

public partial class ContabilidadReportesController : ControllerBase
{
    // ==================== LIBRO MAYOR ====================
    // GET /api/contabilidad-reportes/libro-mayor?mes=11&anio=2025
    // Cuentas sin movimiento en el mes y CFDIs cancelados que siguen con póliza
    [HttpGet("libro-mayor")]
    public async Task<IActionResult> LibroMayor(int mes, int anio)
    {
        try
        {
            // A month outside 1–12 is silently replaced by the current month, but a year outside
            // 2024–2035 is rejected with 400.
            if (mes < 1 || mes > 12) mes = DateTime.Today.Month;
            if (anio < 2024 || anio > 2035) return BadRequest(new { ok = false, error = "Año inválido" });

            var (empresaContableId, contabDb) = await EmpresaContableAsync();
            // An unresolved company database is reported as 200 with ok=false rather than as an
            // HTTP error, and so is a missing fiscal year below.
            if (!DbNameOk(contabDb)) return Ok(new { ok = false, error = "Empresa contable no resuelta" });

            var conn = InstanceConn();

            // Ejercicio contable del año
            int ej = await EjercicioDeAnioAsync(conn, contabDb, anio);
            if (ej <= 0) return Ok(new { ok = false, error = $"No hay ejercicio contable {anio}" });

            var filas = new List<object>();

            // ===== CUENTAS SIN MOVIMIENTO EN EL MES =====
            foreach (IDictionary<string, object> s in await CuentasSinMovimientoAsync(conn, contabDb, ej, mes))
            {
                // nuncaMovio is true when Debe and Haber differ by under 0.01, e.g. 100.004 and
                // 100 give a difference of 0.004.
                double debe = Convert.ToDouble(s["Debe"]);
                double haber = Convert.ToDouble(s["Haber"]);
                filas.Add(new { codigo = s["CODIGO"], nombre = s["NOMBRE"], apertura = debe, saldoFinal = haber, nuncaMovio = Math.Abs(debe - haber) < 0.01 });
            }

            // ===== CFDIs CANCELADOS CON PÓLIZA =====
            var cuentas = new List<object>();
            // The cancelled-invoice section needs a second database; if DbNameOk rejects its name,
            // the list stays empty and addDb is returned as "".
            string addDb = await AddDbAsync(conn, empresaContableId);
            bool addDbOk = DbNameOk(addDb);
            if (addDbOk)
            {
                // This inner try keeps a failure in the cancelled-invoice query from discarding
                // the movement-free accounts already gathered; it is only logged as a warning.
                try
                {
                    foreach (IDictionary<string, object> c in await CfdisCanceladosConPolizaAsync(conn, contabDb, addDb, anio))
                    {
                        cuentas.Add(new
                        {
                            uuid = c["UUID"],
                            serie = c["SERIE"],
                            folio = c["DOCN"],
                            importe = Convert.ToDouble(c["IMPORTE"]),
                            emisor = c["EMISOR"],
                            poliza = $"{c["TDOC"]}-{c["FOLIOPOLIZA"]}",
                            periodo = c["PERIODO"],
                            fecha = c["FECHA"],
                            cancelStatus = c["CANCELSTATUS"],
                            cancelDate = c["CANCELDATE"]
                        });
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "ContabilidadReportes.LibroMayor: no se pudieron leer los CFDIs cancelados");
                }
            }

            return Ok(new
            {
                ok = true,
                contabDb,
                anio,
                mes,
                mesNombre = Meses[mes],
                addDb = addDbOk ? addDb : "",
                sinMovimiento = filas,
                totalSinMov = filas.Count,
                canceladas = cuentas,
                totalCanceladas = cuentas.Count
            });
        }
        catch (Exception ex)
        {
            // Any other exception ends in a generic 500 so that no detail reaches the client.
            _logger.LogError(ex, "ContabilidadReportes.LibroMayor falló");
            return StatusCode(500, new { ok = false, error = "Error interno" });
        }
    }

    // GET /api/contabilidad-reportes/libro-mayor-detalle?cuenta=54090001&anio=2025&delMes=1&alMes=12
    // Detalle de libro mayor de una cuenta: saldo inicial, movimientos con saldo corrido y totales
    [HttpGet("libro-mayor-detalle")]
    public async Task<IActionResult> LibroMayorDetalle(int anio, int delMes, int alMes, string cuenta)
    {
        try
        {
            if (anio < 2024 || anio > 2035) return BadRequest(new { ok = false, error = "Año inválido" });
            // Out-of-range bounds are repaired instead of rejected: delMes=0 becomes 1, and
            // delMes=5 with alMes=3 turns alMes into 12, giving periods 5 to 12.
            if (delMes < 1 || delMes > 12) delMes = 1;
            if (alMes < delMes || alMes > 12) alMes = 12;
            if (string.IsNullOrWhiteSpace(cuenta)) return Ok(new { ok = false, error = "Cuenta requerida" });

            var (empresaContableId, contabDb) = await EmpresaContableAsync();
            if (!DbNameOk(contabDb)) return Ok(new { ok = false, error = "Empresa contable no resuelta" });

            var conn = InstanceConn();

            int ej = await EjercicioDeAnioAsync(conn, contabDb, anio);
            if (ej <= 0) return Ok(new { ok = false, error = $"No hay ejercicio contable {anio}" });

            // The code is trimmed before the lookup, so " 54090001 " finds the same account as
            // "54090001".
            var saldoRow = await CuentaPorCodigoAsync(conn, contabDb, cuenta.Trim());

            if (saldoRow == null)
                return Ok(new { ok = false, error = $"Cuenta {cuenta} no existe en ejercicio contable" });

            int NA = Convert.ToInt32(saldoRow["NA"]);
            string naDesc = Convert.ToString(saldoRow["DESCRIPCION"]) ?? "";
            // The nature read from DESCRIPCION decides the sign of every movement applied to the
            // running balance.
            bool esDeudora = EsDeudora(naDesc);

            // The opening balance is obtained from NA, the fiscal year and delMes, and it seeds
            // the running balance.
            double saldoInicial = await CalcularSaldoInicialAsync(conn, contabDb, NA, ej, delMes);
            double saldoActual = saldoInicial;

            var movsAgrupados = new List<object>();
            double totalCargos = 0;
            double totalAbonos = 0;
            foreach (IDictionary<string, object> mov in await MovimientosCuentaAsync(conn, contabDb, NA, anio, delMes, alMes))
            {
                double importe = Convert.ToDouble(mov["IMPORTE"]);
                // TIPOMOV false is a charge (cargo) and true is a credit (abono).
                bool esCargo = !Convert.ToBoolean(mov["TIPOMOV"]);
                double cargo = esCargo ? importe : 0;
                double abono = esCargo ? 0 : importe;
                // For a debit-nature account, an opening balance of 1000, a charge of 200 and a
                // credit of 50 give 1200 then 1150; a credit-nature account gives 800 then 850.
                saldoActual += esDeudora ? cargo - abono : abono - cargo;
                totalCargos += cargo;
                totalAbonos += abono;

                // Each row carries the balance after its own movement, so the order of rows
                // returned by MovimientosCuentaAsync determines every intermediate saldo.
                movsAgrupados.Add(new
                {
                    periodo = mov["PERIODO"],
                    fecha = mov["FECHA"],
                    poliza = $"{mov["TDOC"]}-{mov["DOCN"]}",
                    concepto = mov["CONCEPTO"],
                    referencia = mov["REFERENCIA"],
                    cargo,
                    abono,
                    saldo = saldoActual
                });
            }

            // With no movements, saldoFinal equals saldoInicial and both totals are 0.
            return Ok(new
            {
                ok = true,
                contabDb,
                anio,
                delMes,
                alMes,
                cuenta = saldoRow["CODIGO"],
                nombre = saldoRow["NOMBRE"],
                tipo = naDesc,
                naturaleza = esDeudora ? "DEUDORA" : "ACREEDORA",
                afectable = Convert.ToInt32(saldoRow["AFECTABLE"]),
                saldoInicial,
                saldoFinal = saldoActual,
                totalCargos,
                totalAbonos,
                movimientos = movsAgrupados
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ContabilidadReportes.LibroMayorDetalle falló");
            return StatusCode(500, new { ok = false, error = "Error interno" });
        }
    }

    // Revisa si las pólizas del rango de periodos cuadran (cargos = abonos).
    // Devuelve null si cuadran, si no hay pólizas o si no se pudo revisar.
    private async Task<string?> AdvertenciaDescuadreAsync(string contabDb, int anio, int ej, int pIni, int pFin)
    {
        // An invalid name or range returns null, the same as a balanced result, so callers cannot
        // tell the two apart.
        if (!DbNameOk(contabDb) || pIni < 1 || pFin > 12 || pFin < pIni) return null;

        try
        {
            // Entries are counted first, and the totals query runs only when at least one exists.
            int polizas = await ContarPolizasAsync(InstanceConn(), contabDb, ej, pIni, pFin);
            if (polizas <= 0) return null;

            var (cargos, abonos) = await TotalesPolizasAsync(InstanceConn(), contabDb, anio, ej, pIni, pFin);
            // The comparison uses a decimal tolerance of 0.01, so totals of 1000.00 and 1000.005
            // count as balanced.
            if (Math.Abs(cargos - abonos) < 0.01m) return null;

            return $"Hay {polizas} pólizas en el periodo y los cargos no cuadran con los abonos";
        }
        catch (Exception ex)
        {
            // Any failure is logged with the database name and reported as null, meaning no
            // warning.
            _logger.LogWarning(ex, "No se pudo revisar el cuadre de pólizas en {ContabDb}", contabDb);
            return null;
        }
    }
}
