/*
 * Serves a GET endpoint that loads open payable documents as of a cut-off date and reshapes them
 * into one JSON response. Rows come from CargarCxpAsync over an open Microsip connection. Peso
 * rows feed the KPIs, the per-supplier aging, the bucket totals and the weekly calendar, while the
 * document list keeps every currency. The calendar walks Monday-to-Sunday weeks from the cut-off
 * and carries a running sum across its rows. Any failure along the way is logged and answered with
 * 503 instead of partial data.
 */
using System.Globalization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Infrastructure;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// /api/compras-flujo — la vista "Flujo": qué te deben (CxC) y qué
/// debes (CxP) sobre bolsa legacy Microsip (híbrido: SDK para operar,
/// legacy para leer — PLAN_181 §4).
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    // ── Cuentas por pagar ────────────────────────────────────────────
    // Qué debe la empresa y cuándo vence. Solo se suman documentos en MXN;
    // los de otras monedas se cuentan aparte (PLAN_181 §16.1).
    [HttpGet("cxp")]
    public async Task<IActionResult> Cxp([FromQuery] string? corte, [FromQuery] int semanas = 4)
    {
        try
        {
            var hoy = ParseCorte(corte);
            // A request for fewer than 4 or more than 56 weeks is pulled to the nearest bound, so
            // the calendar always has 4 to 56 week rows, plus the overdue row and the later row.
            semanas = Math.Clamp(semanas, 4, 56);

            // The connection is disposed when the method returns, on both the success path and the
            // error path.
            using var cn = MicrosipConnection.Connect(_connectionString);
            await cn.OpenAsync();
            var filas = await CargarCxpAsync(cn, hoy);

            // Los totales son en MXN; lo que va en otra moneda solo se
            // cuenta aparte para no sumar pesos con dólares.
            var mxn = filas.Where(f => f.Moneda.Equals("MXN", StringComparison.OrdinalIgnoreCase)).ToList();
            // This count of non-peso documents is reported as otrasMonedas, so the client knows
            // the totals leave them out.
            int excluidas = filas.Count - mxn.Count;

            // DiasVencido above zero is overdue, and zero down to -7 means due today or within
            // seven days. Any AutEstado other than the approved state counts as unauthorized, so
            // the two authorization sums together equal totalPorPagar.
            var kpis = new
            {
                totalPorPagar = mxn.Sum(f => f.Saldo),
                facturas = mxn.Count,
                proveedores = mxn.Select(f => f.ProveedorId).Distinct().Count(),
                vencido = mxn.Where(f => f.DiasVencido > 0).Sum(f => f.Saldo),
                facturasVencidas = mxn.Count(f => f.DiasVencido > 0),
                porVencer7 = mxn.Where(f => f.DiasVencido <= 0 && f.DiasVencido >= -7).Sum(f => f.Saldo),
                facturasPorVencer7 = mxn.Count(f => f.DiasVencido <= 0 && f.DiasVencido >= -7),
                autorizadoPorPagar = mxn.Where(f => f.AutEstado.Equals(CxpEstadoAprobado, StringComparison.OrdinalIgnoreCase)).Sum(f => f.Saldo),
                sinAutorizar = mxn.Where(f => !f.AutEstado.Equals(CxpEstadoAprobado, StringComparison.OrdinalIgnoreCase)).Sum(f => f.Saldo),
                otrasMonedas = excluidas,
            };

            // This builds one aging row per supplier and lists them with the largest overdue
            // amount first, breaking ties by total owed.
            var porProveedor = mxn
                .GroupBy(f => f.ProveedorId)
                .Select(g =>
                {
                    // Every bucket in TramosCxp gets a key, set to zero when the supplier has no
                    // rows in it, so the bucket lookups below always find a value for those names.
                    var porTramo = TramosCxp.ToDictionary(x => x, x => g.Where(f => f.Tramo == x).Sum(f => f.Saldo));
                    decimal totalP = g.Sum(f => f.Saldo);
                    // The name, RFC and credit limit are all taken from the supplier's first row.
                    decimal? limite = g.First().LimiteCredito;
                    // A supplier's overdue amount is the total minus the current bucket. Credit
                    // use is rounded to one decimal, so 150000 owed against a 200000 limit gives
                    // 75.0, and a missing or non-positive limit yields null.
                    return new
                    {
                        proveedorId = g.Key,
                        proveedor = g.First().Proveedor,
                        rfc = g.First().Rfc,
                        porVencer = porTramo["corriente"],
                        d1_30 = porTramo["v1_30"],
                        d31_60 = porTramo["v31_60"],
                        d61_90 = porTramo["v61_90"],
                        d90 = porTramo["mas_de_90"],
                        total = totalP,
                        vencido = totalP - porTramo["corriente"],
                        facturas = g.Count(),
                        maxDiasVencido = g.Max(f => f.DiasVencido),
                        limiteCredito = limite,
                        // % del crédito consumido; null si el proveedor no
                        // tiene límite (PLAN_181 §16.1).
                        usoCreditoPct = limite is > 0 ? (decimal?)Math.Round(totalP * 100 / limite.Value, 1) : null,
                    };
                })
                .OrderByDescending(x => x.vencido)
                .ThenByDescending(x => x.total)
                .ToList();

            // These are the bucket totals over all peso rows, returned as totalesTramo.
            var porTramoCorte = TramosCxp.ToDictionary(x => x, x => mxn.Where(f => f.Tramo == x).Sum(f => f.Saldo));
            // This gives the days since Monday: .NET numbers Sunday as 0, so shifting by 6 mod 7
            // makes Monday 0 and Sunday 6. A Wednesday cut-off gives (3+6)%7 = 2, which puts
            // lunesActual two days earlier.
            int dow = ((int)hoy.DayOfWeek + 6) % 7;
            var lunesActual = hoy.AddDays(-dow);
            var semanasCorte = new List<object>();

            // Acumulado corrido: lo vencido arrastra a las semanas siguientes.
            var vencidos = mxn.Where(f => f.FechaPagoEsperada < hoy).ToList();
            // All calendar rows share this running total. Each row's acumulado is the value after
            // adding that row's own amount, starting with the overdue row.
            decimal arrastreInicial = 0;
            arrastreInicial += vencidos.Sum(f => f.Saldo);
            semanasCorte.Add(new
            {
                clave = "vencido",
                etiqueta = TextoVencido,
                desde = (string?)null,
                hasta = hoy.AddDays(-1).ToString("yyyy-MM-dd"),
                monto = vencidos.Sum(f => f.Saldo),
                facturas = vencidos.Count,
                acumulado = arrastreInicial,
            });

            for (int i = 0; i < semanas; i++)
            {
                var lunes = lunesActual.AddDays(7 * i);
                var domingo = lunes.AddDays(6);
                // Week 0 starts at the cut-off rather than its Monday, because earlier days
                // already fall in the overdue row. Every later week runs a full Monday to Sunday.
                var desde = i == 0 ? hoy : lunes;
                var grupo = mxn
                    .Where(f => f.FechaPagoEsperada >= desde && f.FechaPagoEsperada <= domingo)
                    .ToList();
                arrastreInicial += grupo.Sum(f => f.Saldo);
                // Week 0 uses the fixed this-week label. The other weeks show a day-and-month
                // range formatted with the invariant culture, so month names come out in English.
                semanasCorte.Add(new
                {
                    clave = string.Concat("Semana ", i.ToString()),
                    etiqueta = i == 0
                        ? TextoEstaSemana
                        : string.Concat(lunes.ToString("dd 'de' MMMM", CultureInfo.InvariantCulture), " al ", domingo.ToString("dd 'de' MMMM", CultureInfo.InvariantCulture)),
                    desde = desde.ToString("yyyy-MM-dd"),
                    hasta = domingo.ToString("yyyy-MM-dd"),
                    monto = grupo.Sum(f => f.Saldo),
                    facturas = grupo.Count,
                    acumulado = arrastreInicial,
                });
            }

            // Lo que vence después del horizonte va en una sola fila.
            var finHorizonte = lunesActual.AddDays(7 * semanas - 1);
            // finHorizonte is the Sunday that closes the last week; with 4 weeks it is lunesActual
            // plus 27 days. The overdue, weekly and later ranges meet at whole days, so the last
            // acumulado sums all of them.
            var despues = mxn.Where(f => f.FechaPagoEsperada > finHorizonte).ToList();
            arrastreInicial += despues.Sum(f => f.Saldo);
            semanasCorte.Add(new
            {
                clave = "despues",
                etiqueta = TextoDespues,
                desde = finHorizonte.AddDays(1).ToString("yyyy-MM-dd"),
                hasta = (string?)null,
                monto = despues.Sum(f => f.Saldo),
                facturas = despues.Count,
                acumulado = arrastreInicial,
            });

            // The document list draws on all rows, other currencies included, ordered most overdue
            // first and then by supplier name. The module code picks the type label, falling back
            // to TextoCompra for anything that is not ModComp or ModCp.
            var detalle = filas
                .OrderByDescending(f => f.DiasVencido)
                .ThenBy(f => f.Proveedor)
                .Select(f => new
                {
                    documentId = f.DocumentID,
                    folio = f.Folio,
                    tipo = f.Modulo == ModComp ? TextoFacturaProveedor
                        : f.Modulo == ModCp ? TextoPagare
                        : TextoCompra,
                    proveedorId = f.ProveedorId,
                    proveedor = f.Proveedor,
                    rfc = f.Rfc,
                    fechaDoc = f.FechaDoc.ToString("yyyy-MM-dd"),
                    vence = f.Vence.ToString("yyyy-MM-dd"),
                    fechaPago = f.FechaPagoEsperada.ToString("yyyy-MM-dd"),
                    diasVencido = f.DiasVencido,
                    tramo = f.Tramo,
                    total = f.Total,
                    saldo = f.Saldo,
                    moneda = f.Moneda,
                    plazo = f.Plazo ?? string.Empty,
                    autorizada = f.AutEstado.Equals(CxpEstadoAprobado, StringComparison.OrdinalIgnoreCase),
                    autEstado = f.AutEstado,
                })
                .ToList();

            // The response echoes the parsed cut-off date, so the client sees which day the
            // figures refer to.
            return Ok(new
            {
                ok = true,
                corte = hoy.ToString("yyyy-MM-dd"),
                kpis,
                totalesTramo = porTramoCorte,
                antiguedad = porProveedor,
                calendario = semanasCorte,
                facturas = detalle,
            });
        }
        catch (Exception ex)
        {
            // Every exception ends here, including a failed connection or query. It is logged with
            // its details, and the client receives only a generic message with status 503 and ok
            // set to false.
            _logger.LogError(ex, "ComprasFlujo.Cxp error");
            return StatusCode(StatusCodes.Status503ServiceUnavailable, new { ok = false, error = TextoNoPuedeConsultar });
        }
    }
}
