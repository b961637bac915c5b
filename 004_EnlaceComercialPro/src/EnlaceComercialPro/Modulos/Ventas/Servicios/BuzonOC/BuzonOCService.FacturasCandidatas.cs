/*
 * Lists invoices that could match an incoming order, builds follow-up rows for tracked invoices,
 * and invoices an order. ListarCandidatasAsync and ConsultarSeguimientoAsync both pass through the
 * BuzonDisponibleAsync gate first and return an empty list when it fails. FacturarAsync delegates
 * the invoicing and then records its outcome.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Utilidades;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public partial class BuzonOCService : IBuzonOCService
{
	/// <summary>
	/// A false result here makes both callers return an empty list without running any further
	/// query.
	/// </summary>
	private static async Task<bool> BuzonDisponibleAsync(SqlConnection c, SqlTransaction? tx)
	{
		return await Despacho.EsquemaSeguimientoOcAsync(c, tx, 0);
	}

	public async Task<List<BuzonFacturaCandidata>> ListarCandidatasAsync(int idEntrante)
	{
		await using (SqlConnection c = new SqlConnection(this.CadenasConexion.GetConexionIBC()))
		{
			await c.OpenAsync();
			if (!(await BuzonOCService.BuzonDisponibleAsync(c, null)))
			{
				return new List<BuzonFacturaCandidata>();
			}
			// This result is passed as the option argument of the next query.
			bool opcion = await Despacho.ExtrasBuzonOcListoAsync(c, null, 0);
			(string, int?, string, decimal?, DateTime, long?, decimal?) tuple = await Despacho.EntradaCandidatasOcAsync(c, opcion, idEntrante, 0);
			// Returns empty when the first tuple value is null, when the second has no value, or
			// when both checks on the first value hold.
			if (tuple.Item1 == null || !tuple.Item2.HasValue || (Despacho.TextosDistintos(tuple.Item1, nsj.dltz(11814), 0) && Despacho.TextosDistintos(tuple.Item1, nsj.dltz(11808), 0)))
			{
				return new List<BuzonFacturaCandidata>();
			}
			int value = tuple.Item2.Value;
			// A null Item3 becomes an empty string before trimming, and Item5 is reduced to its
			// date, so any time of day is dropped.
			return (await Despacho.FacturasCandidatasOcAsync(c, value, (int)nsh.dltr(47), (tuple.Item3 ?? "").Trim(), tuple.Item6, tuple.Item7, tuple.Item4, tuple.Item5.Date, 0)).ToList<BuzonFacturaCandidata>();
		}
	}

	private static async Task<List<BuzonFacturaSeguimiento>> ConsultarSeguimientoAsync(SqlConnection c, SqlTransaction? tx, IEnumerable<int>? ids)
	{
		if (!(await BuzonOCService.BuzonDisponibleAsync(c, tx)))
		{
			return new List<BuzonFacturaSeguimiento>();
		}
		bool flag1 = await Despacho.EsquemaSeguimientoOcAsync(c, tx, 1);
		bool flag = await Despacho.EsquemaSeguimientoOcAsync(c, tx, 2);
		// A null ids means no filter, and duplicates are removed; a non-null but empty set returns
		// empty before querying.
		List<int>? list = ids?.Distinct().ToList();
		if (list != null && list.Count == 0)
		{
			return new List<BuzonFacturaSeguimiento>();
		}
		List<BuzonFacturaSeguimiento> list2 = (await Despacho.FacturasDeEntradasOcAsync(c, list, flag1, flag, tx, 0)).ToList<BuzonFacturaSeguimiento>();
		foreach (BuzonFacturaSeguimiento fila in list2)
		{
			// Only rows that are both Timbrada and Viva get a computed Cobrado; all others get
			// zero.
			fila.Cobrado = ((fila.Timbrada && fila.Viva) ? Despacho.OperarDecimales(decimal.Zero, Despacho.OperarDecimales(fila.Total, fila.Saldo, 2), 5) : decimal.Zero);
			// The first match wins: deleted or cancelled, then cancellation in progress, then not
			// stamped; for stamped rows, Saldo is tested against 0.01 before Cobrado, and
			// EnviadaEn decides the last two stages.
			fila.Etapa = ((fila.Eliminada || fila.Cancelada) ? nsj.dltz(3616) : (fila.CancelacionEnProceso ? nsj.dltz(11779) : (fila.Timbrada ? (Despacho.CompararDecimales(fila.Saldo, 0.01m, 3) ? nsj.dltz(11806) : (Despacho.CompararDecimales(fila.Cobrado, 0.01m, 0) ? nsj.dltz(11805) : ((!fila.EnviadaEn.HasValue) ? nsj.dltz(11804) : nsj.dltz(3843)))) : nsj.dltz(11803))));
		}
		return list2;
	}

	public async Task<BuzonResultadoFactura?> FacturarAsync(int idEntrante, IReadOnlyDictionary<int, int> productoPorLinea, IReadOnlyDictionary<int, string>? descripcionPorLinea, string usuario, BuzonCfdi cfdi, IReadOnlyDictionary<int, decimal> cantidadPorLinea, int? taxTypeId, bool confirmarPrecios)
	{
		// Either outcome is logged under the same idEntrante and usuario, and the result is
		// returned unchanged. On success, a null Folio falls back to DocumentId, and the tax and
		// warning parts become empty strings when they are absent.
		BuzonResultadoFactura buzonResultadoFactura = await this.FacturarLineasAsync(idEntrante, productoPorLinea, descripcionPorLinea, usuario, cfdi, cantidadPorLinea, taxTypeId, confirmarPrecios);
		BuzonResultadoFactura result = buzonResultadoFactura;
		if (result.Ok)
		{
			await this.AnotarEventoAsync(idEntrante, nsj.dltz(11855), Despacho.CombinarRuta(new string[5]
			{
				nsj.dltz(11583),
				result.Folio ?? Despacho.ConcatenarTexto(nsj.dltz(3871), result.DocumentId.ToString(), 0),
				nsj.dltz(11856),
				(result.Impuesto != null) ? Despacho.ConcatenarTexto(nsj.dltz(11857), result.Impuesto, 0) : "",
				(result.Avisos.Count > 0) ? Despacho.ConcatenarTexto(nsj.dltz(6672), Despacho.UnirTextos(nsj.dltz(2555), result.Avisos, 0), 0) : ""
			}, 1), usuario);
		}
		else
		{
			await this.AnotarEventoAsync(idEntrante, nsj.dltz(11858), result.Error, usuario);
		}
		return result;
	}
}
