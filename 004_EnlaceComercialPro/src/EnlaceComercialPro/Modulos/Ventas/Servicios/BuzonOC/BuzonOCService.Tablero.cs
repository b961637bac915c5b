/*
 * Computes the purchase-order inbox dashboard for one month in a single pass over one open
 * connection. It loads incoming orders and their live invoices, then derives the counts, amounts,
 * alerts, average hours and per-customer rows from those two in-memory lists.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

public partial class BuzonOCService
{
	public async Task<BuzonTablero> ObtenerTableroAsync(int diasEstancada, int anio = 0, int mes = 0)
	{
		// Out-of-range inputs are pinned rather than rejected: 0 becomes 1 and 400 becomes 365.
		diasEstancada = Math.Clamp(diasEstancada, 1, 365);
		DateTime hoy = DateTime.Today;
		// A year outside 2020–2030, including the default 0, falls back to the current year; month
		// 0 likewise falls back to the current month.
		if (anio < 2020 || anio > 2030)
		{
			anio = hoy.Year;
		}
		if (mes < 1 || mes > 12)
		{
			mes = hoy.Month;
		}
		DateTime ini = new DateTime(anio, mes, 1);
		// This is the exclusive upper bound of the period, so December 2024 gives 1 January 2025.
		DateTime fin = ini.AddMonths(1);
		BuzonTablero result = new BuzonTablero
		{
			DiasEstancada = diasEstancada,
			Anio = anio,
			Mes = mes
		};
		await using SqlConnection conn = _conexionZALSAZO.GetConexionZALSAZO();
		await conn.OpenAsync();
		// The schema is ensured on this same connection before any query runs.
		await AseguraSchemaPanelOCAsync(conn);
		List<(int IdEntrante, string NumeroOC, string Cliente, int? IdCliente, decimal? TotalOc, string Etapa, DateTime FechaRecepcion)> entrantes = (await ObtenerEntrantesPanelOCAsync(conn, ini)).ToList();
		// ToDictionary throws if the loader ever returns the same IdEntrante twice.
		Dictionary<int, (int IdEntrante, string NumeroOC, string Cliente, int? IdCliente, decimal? TotalOc, string Etapa, DateTime FechaRecepcion)> porEntrada = entrantes.ToDictionary(e => e.IdEntrante);
		// Invoices are requested only for the loaded entries, and only those marked Viva are used
		// below.
		List<BuzonFacturaSeguimiento> facturas = (await ObtenerFacturasSeguimientoAsync(conn, entrantes.Select(e => e.IdEntrante), null)).Where((BuzonFacturaSeguimiento f) => f.Viva).ToList();
		result.PorRevisar = entrantes.Count(e => string.Equals(e.Etapa, "Por buscar OC", StringComparison.OrdinalIgnoreCase));
		result.Parciales = entrantes.Count(e => string.Equals(e.Etapa, "OC parcial sin SOC", StringComparison.OrdinalIgnoreCase));
		// An order is stale only when received strictly before this date: with 7 days and today
		// the 10th, the 2nd counts but the 3rd at midnight does not.
		DateTime limite = hoy.AddDays(-diasEstancada);
		foreach (var entrante in entrantes.Where(e => DateTime.Compare(e.FechaRecepcion, limite) < 0).OrderBy(e => e.FechaRecepcion))
		{
			result.Estancadas++;
			result.Alertas.Add(new BuzonAlerta
			{
				Tipo = "Entrante",
				IdEntrante = entrante.IdEntrante,
				NumeroOC = entrante.NumeroOC,
				Cliente = entrante.Cliente,
				Dias = (int)(hoy - entrante.FechaRecepcion).TotalDays,
				Monto = (entrante.TotalOc ?? 0m)
			});
		}
		foreach (BuzonFacturaSeguimiento borrador in facturas.Where((BuzonFacturaSeguimiento f) => string.Equals(f.Etapa, "Borrador SAE", StringComparison.OrdinalIgnoreCase)))
		{
			result.Borradores++;
			result.MontoBorradores += borrador.Total;
			// A missing entry yields the default tuple, leaving NumeroOC and Cliente null on the
			// alert.
			var entrada = porEntrada.GetValueOrDefault(borrador.IdEntrante);
			result.Alertas.Add(new BuzonAlerta
			{
				Tipo = "Borrador SAE",
				IdEntrante = borrador.IdEntrante,
				NumeroOC = entrada.NumeroOC,
				Cliente = entrada.Cliente,
				Folio = borrador.Folio,
				Dias = (borrador.Fecha.HasValue ? ((int)(hoy - borrador.Fecha.Value).TotalDays) : 0),
				Monto = borrador.Total
			});
		}
		foreach (BuzonFacturaSeguimiento sinTimbrar in facturas.Where((BuzonFacturaSeguimiento f) => string.Equals(f.Etapa, "Sin timbrar", StringComparison.OrdinalIgnoreCase)))
		{
			result.SinEnviar++;
			var entrada = porEntrada.GetValueOrDefault(sinTimbrar.IdEntrante);
			result.Alertas.Add(new BuzonAlerta
			{
				Tipo = "Sin enviar",
				IdEntrante = sinTimbrar.IdEntrante,
				NumeroOC = entrada.NumeroOC,
				Cliente = entrada.Cliente,
				Folio = sinTimbrar.Folio,
				Dias = (sinTimbrar.FechaTimbrado.HasValue ? ((int)(hoy - sinTimbrar.FechaTimbrado.Value).TotalDays) : 0),
				Monto = sinTimbrar.Total
			});
		}
		// This total spans every loaded entry, not just the selected month.
		result.PorCobrar = facturas.Where((BuzonFacturaSeguimiento f) => f.Timbrada).Sum((BuzonFacturaSeguimiento f) => f.Saldo);
		// The period is half-open, [ini, fin).
		var entrantesMes = entrantes.Where(e => e.FechaRecepcion >= ini && e.FechaRecepcion < fin).ToList();
		result.RecibidasPeriodo = entrantesMes.Count;
		HashSet<int> idsMes = new HashSet<int>(entrantesMes.Select(e => e.IdEntrante));
		List<BuzonFacturaSeguimiento> facMes = facturas.Where((BuzonFacturaSeguimiento f) => idsMes.Contains(f.IdEntrante)).ToList();
		result.CobradoPeriodo = facMes.Sum((BuzonFacturaSeguimiento f) => f.Cobrado);
		List<decimal> horas = facMes.Where((BuzonFacturaSeguimiento f) => f.FechaTimbrado.HasValue)
			.Select((BuzonFacturaSeguimiento f) => (decimal)(f.FechaTimbrado.Value - porEntrada[f.IdEntrante].FechaRecepcion).TotalHours)
			.Where(h => h >= 0m)
			.ToList();
		// Decimal Math.Round defaults to banker's rounding, so 12.25 hours becomes 12.2; with no
		// timed invoices the average stays null.
		result.HorasPromedioTimbrado = ((horas.Count > 0) ? new decimal?(Math.Round(horas.Average(), 1)) : null);
		result.PorCliente = entrantesMes
			.GroupBy(e => (IdCliente: e.IdCliente, Cliente: e.Cliente ?? ""))
			.Select(g => new BuzonTableroCliente
			{
				BusinessEntityID = g.Key.IdCliente,
				Cliente = g.Key.Cliente,
				Recibidas = g.Count(),
				MontoOc = g.Sum(e => e.TotalOc ?? 0m),
				PorRevisar = g.Count(e => string.Equals(e.Etapa, "Por buscar OC", StringComparison.OrdinalIgnoreCase)),
				Parciales = g.Count(e => string.Equals(e.Etapa, "OC parcial sin SOC", StringComparison.OrdinalIgnoreCase)),
				Facturado = facMes.Where(f => g.Any(e => e.IdEntrante == f.IdEntrante)).Sum(f => f.Total)
			})
			.OrderByDescending(x => x.MontoOc)
			.ToList();
		// Alerts are ordered stale entries first, then "Borrador SAE", then the rest, each by most
		// days, and capped at 40.
		result.Alertas = result.Alertas.OrderBy((BuzonAlerta a) => string.Equals(a.Tipo, "Entrante", StringComparison.OrdinalIgnoreCase) ? 0 : (string.Equals(a.Tipo, "Borrador SAE", StringComparison.OrdinalIgnoreCase) ? 1 : 2)).ThenByDescending((BuzonAlerta a) => a.Dias).Take(40).ToList();
		return result;
	}
}
