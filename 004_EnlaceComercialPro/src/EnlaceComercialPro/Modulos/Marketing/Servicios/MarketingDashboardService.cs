/*
 * Builds a marketing funnel for a trailing window of days. Two grouped queries over prospects, one
 * by channel and one by campaign, share the date, optional company and exclusion filters. Totals
 * and the conversion rate are then derived in memory from the channel rows.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using System.Diagnostics;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

public class CanalFila { public string Canal { get; set; } = ""; public int Leads { get; set; } public int Ganados { get; set; } }
public class CampaniaFila { public string Campania { get; set; } = ""; public int Leads { get; set; } public int Ganados { get; set; } }
public class MarketingEmbudo
{
	public int Dias { get; set; }
	public int TotalLeads { get; set; }
	public int TotalGanados { get; set; }
	public double TasaConversion { get; set; }
	public List<CanalFila> PorCanal { get; set; } = new();
	public List<CampaniaFila> PorCampania { get; set; } = new();
}

public class MarketingDashboardService : IMarketingDashboardService
{
	private readonly IConexionMaestra db;
	/// <summary>
	/// A prospect counts as won when its status starts with GANAD or it has a converted company;
	/// both queries share this test.
	/// </summary>
	private const string QGanado = "(Estatus LIKE 'GANAD%' OR IdEmpresaConvertida IS NOT NULL)";
	private const string QSinFusionados = "ISNULL(Estatus,'') <> 'FUSIONADO' AND ISNULL(Origen,'') <> 'LORLEREL'";

	public MarketingDashboardService(IConexionMaestra db) { this.db = db; }

	public async Task<MarketingEmbudo> EmbudoAsync(int dias, string empresa = null)
	{
		// Out-of-range windows fall back to 90, so 0 or 4000 both become 90.
		if (dias <= 0 || dias > 3650) dias = 90;
		var r = new MarketingEmbudo { Dias = dias };
		try
		{
			using var cx = db.AbrirMaestra();
			// The column must stay first because the campaign query prefixes this string with
			// "p.".
			var cond = $"FechaAlta >= DATEADD(DAY,-{dias},GETDATE())";
			var filEmp = string.IsNullOrWhiteSpace(empresa) ? "" : " AND Empresa=@emp";

			r.PorCanal = (await cx.QueryAsync<CanalFila>($@"
SELECT ISNULL(NULLIF(Canal,''),'Sin canal') Canal,
       COUNT(*) Leads,
       SUM(CASE WHEN {QGanado} THEN 1 ELSE 0 END) Ganados
FROM Prospecto
WHERE {cond}{filEmp} AND {QSinFusionados}
GROUP BY ISNULL(NULLIF(Canal,''),'Sin canal')
ORDER BY Leads DESC;", new { emp = empresa })).ToList();

			r.PorCampania = (await cx.QueryAsync<CampaniaFila>($@"
SELECT ISNULL(NULLIF(cp.Nombre,''),'Sin campaña') Campania,
       COUNT(DISTINCT p.IdProspecto) Leads,
       COUNT(DISTINCT CASE WHEN {QGanado} THEN p.IdProspecto END) Ganados
FROM Prospecto p
JOIN CampanaProspecto cp ON cp.IdProspecto=p.IdProspecto
WHERE p.{cond}{filEmp} AND {QSinFusionados}
GROUP BY cp.Nombre ORDER BY Leads DESC;", new { emp = empresa })).Take(20).ToList();

			// Totals use channel rows because every prospect falls into exactly one channel group,
			// while campaign rows omit prospects without a campaign and are capped at 20.
			r.TotalLeads = r.PorCanal.Sum(x => x.Leads);
			r.TotalGanados = r.PorCanal.Sum(x => x.Ganados);
			// Example: 37 won of 240 leads gives 15.41..., rounded to 15.4; no leads gives 0.
			r.TasaConversion = r.TotalLeads > 0 ? Math.Round(100.0 * r.TotalGanados / r.TotalLeads, 1) : 0;
		}
		catch (Exception ex) { Debug.WriteLine("[MARKETING_DASH] " + ex.ToString()); }
		// If a query throws, the error only goes to debug output, and whatever was filled before
		// is returned.
		return r;
	}
}
