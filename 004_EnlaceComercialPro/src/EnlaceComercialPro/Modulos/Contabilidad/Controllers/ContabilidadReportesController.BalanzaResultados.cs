/*
 * Serves two accounting report endpoints for the active company's accounting database. Both
 * endpoints get the database name from EmpresaContableAsync and check it with DbNameOk, then query
 * through ContabilidadSql on InstanceConn(). Balanza checks the month, year and prefix length,
 * looks up the fiscal year for the requested year and loads result balances for the month. It then
 * sums those balances per account prefix and builds income and expense sections, with names taken
 * from the account catalog. A missing database or fiscal year is answered with 200 and ok=false,
 * while an exception is logged and answered with 503.
 */
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    public partial class ContabilidadReportesController : ControllerBase
    {
        /// <summary>Empresa CONTABLE activa → (RFC, nombre de su BD).</summary>
        private async Task<(string rfc, string db)> EmpresaContableAsync()
        {
            var actual = await _contab.ActualAsync();
            // A null current company becomes two empty strings rather than an exception, so
            // callers rely on the DbNameOk check.
            return (actual?.Rfc ?? "", actual?.Db ?? "");
        }

        // -------- GET api/contabilidad-reportes/anios --------
        /// <summary>Años con información en la BD contable activa.</summary>
        [HttpGet("anios")]
        public async Task<IActionResult> Anios()
        {
            try
            {
                var (_, db) = await EmpresaContableAsync();
                if (!DbNameOk(db))
                    return Ok(new { ok = false, error = "No hay BD contable asignada para esta empresa." });

                var anios = await ContabilidadSql.AniosAsync(InstanceConn(), db);

                return Ok(new { ok = true, contabDb = db, anios });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "contab/anios falló");
                // The message is the same one Balanza uses, so clients cannot tell from it which
                // endpoint failed.
                return StatusCode(503, new { ok = false, error = "No se pudo generar la balanza desde la BD contable." });
            }
        }

        // ---------------- Ingresos / egresos del periodo ----------------
        // GET api/contabilidad-reportes/balanza-resultados?anio&mes&seg1
        [HttpGet("balanza-resultados")]
        public async Task<IActionResult> BalanzaResultados([FromQuery] int mes, [FromQuery] int anio, [FromQuery] int seg1)
        {
            try
            {
                // An out-of-range month quietly falls back to the current month, whereas a bad
                // year is rejected below, so Meses[mes] always gets a value from 1 to 12.
                if (mes < 1 || mes > 12) mes = DateTime.Now.Month;
                if (anio < 2020 || anio > 2100)
                    return BadRequest(new { ok = false, error = "Parámetros inválidos (anio)." });
                // seg1 is the prefix length used for grouping, and out-of-range input defaults to
                // 4.
                if (seg1 < 1 || seg1 > 99) seg1 = 4;

                var (_, db) = await EmpresaContableAsync();
                if (!DbNameOk(db))
                    return Ok(new { ok = false, error = "No hay BD contable asignada para esta empresa." });

                // Ejercicio del año pedido
                var ejercicio = await ContabilidadSql.EjercicioAsync(InstanceConn(), db, anio);
                // A value of zero or less means no fiscal year was found for that year.
                if (ejercicio <= 0)
                    return Ok(new { ok = false, error = $"No hay ejercicio activo para {anio}." });

                var filas = await ContabilidadSql.SaldosResultadosAsync(InstanceConn(), db, ejercicio, mes);

                var nombresCuentas = await NombresCuentasAsync(db);

                // Acumula el saldo por los primeros `seg1` dígitos de la cuenta,
                // recordando su sección y su grupo de 2 dígitos.
                var saldos = new Dictionary<string, double>();
                var secciones = new Dictionary<string, string>();
                var grupos = new Dictionary<string, string>();
                foreach (var r in filas)
                {
                    var row = (IDictionary<string, object>)r;
                    string codigo = Convert.ToString(row["CE_Codigo"]);
                    string tipo = Convert.ToString(row["Tipo"]);
                    double saldo = Convert.ToDouble(row["Saldo"]);
                    string seccion = tipo == "A" ? "Ingresos" : "Egresos";
                    // For example, with seg1=4 the code "410201" gives clave "4102" and grupo
                    // "41". A code shorter than seg1, such as "41", is used whole.
                    string clave = codigo.Length >= seg1 ? codigo.Substring(0, seg1) : codigo;
                    string grupo = codigo.Length >= 2 ? codigo.Substring(0, 2) : codigo;
                    // The first row seen for a key fixes its section and group. Later rows with
                    // the same prefix add their balance even if their Tipo differs.
                    if (!saldos.ContainsKey(clave))
                    {
                        saldos[clave] = 0;
                        secciones[clave] = seccion;
                        grupos[clave] = grupo;
                    }
                    saldos[clave] += saldo;
                }

                var (ingresos, totalIngresos) = ArmarSeccion("Ingresos", saldos, secciones, grupos, nombresCuentas);
                var (egresos, totalEgresos) = ArmarSeccion("Egresos", saldos, secciones, grupos, nombresCuentas);
                // A zero result counts as profit, because esUtilidad below uses >= 0.
                double utilidad = totalIngresos - totalEgresos;

                // El aviso viene del backend para que el agente
                // solo lo reporte, no lo calcule.
                string avisoSaldos = await AvisoSaldosAsync(db, anio, ejercicio, 1, mes);

                return Ok(new
                {
                    ok = true, avisoSaldos, contabDb = db, anio, mes, mesNombre = Meses[mes],
                    ingresos, egresos, totalIngresos, totalEgresos, utilidad,
                    esUtilidad = utilidad >= 0
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "contab/balanza falló");
                return StatusCode(503, new { ok = false, error = "No se pudo generar la balanza desde la BD contable." });
            }
        }

        private async Task<Func<string, string>> NombresCuentasAsync(string contabDb)
        {
            var names = new Dictionary<string, string>();
            foreach (var c in await ContabilidadSql.CatalogoCuentasAsync(InstanceConn(), contabDb))
            {
                var row = (IDictionary<string, object>)c;
                string code = Convert.ToString(row["CE_Codigo"]);
                // If the catalog repeats a code, the first name seen is kept.
                if (!names.ContainsKey(code))
                    names[code] = Convert.ToString(row["CE_Nombre"]);
            }

            // The returned lookup holds on to the dictionary, and codes missing from the catalog
            // get the fixed label instead of failing.
            return cuenta => names.TryGetValue(cuenta, out string? nombre) ? nombre : "(sin nombre)";
        }
    }
}
