/*
 * Builds one dashboard result by calling several existing sales, support, renewal and marketing
 * services in turn and copying their figures into a single PanoramaCrmData. Every section runs in
 * its own try/catch: on failure it logs a warning, adds a user-facing notice to Meta.Avisos and
 * leaves that section's defaults, so the caller always gets a partial result instead of an
 * exception. The scope decides what runs: SoloDe narrows the sales, funnel and support queries,
 * EsGerencia enables the trend and marketing blocks, and VeTodoPostVenta enables renewals.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dashboard;
using EnlaceComercialPro.Modulos.Crm.Servicios.Reportes;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Panorama;

/// <summary>
/// Orquestador del dashboard de Panorama. Reutiliza los servicios herenciales existentes
/// según el alcance del usuario. Cada bloque falla de forma
/// aislada: si uno lanza excepción, se registra un aviso y el resto se devuelve.
/// </summary>
public class PanoramaCrmService : IPanoramaCrmService
{
    /// <summary>
    /// Injected services, each used by only one or two sections; none of them is written to after
    /// construction.
    /// </summary>
    private readonly IDashboardCrmService _dash;
    private readonly IMarketingDashboardService _mkt;
    private readonly IHelpDeskExtrasService _hd;
    private readonly ILicenciasRepository _lic;
    private readonly ILicenciasAvanzadoService _licAv;
    private readonly IPolizasAvanzadoService _pol;
    private readonly IReportesAvanzadosService _repAv;
    private readonly ILogger<PanoramaCrmService> _log;

    public PanoramaCrmService(
        IDashboardCrmService dash,
        IMarketingDashboardService mkt,
        IHelpDeskExtrasService hd,
        ILicenciasRepository lic,
        ILicenciasAvanzadoService licAv,
        IPolizasAvanzadoService pol,
        IReportesAvanzadosService repAv,
        ILogger<PanoramaCrmService> log)
    {
        _dash = dash; _mkt = mkt; _hd = hd; _lic = lic;
        _licAv = licAv; _pol = pol; _repAv = repAv; _log = log;
    }

    /// <summary>Construye el panorama; embudo y tendencia usan la misma ventana que el dashboard CRM.</summary>
    public async Task<PanoramaCrmData> GetPanoramaAsync(PanoramaScope scope, int dias)
    {
        // Any window outside 1..365 days, for example 0 or 400, silently becomes 30, and Meta.Dias
        // reports the corrected value.
        if (dias < 1 || dias > 365) dias = 30;

        var data = new PanoramaCrmData
        {
            Meta =
            {
                EsGerencia = scope.EsGerencia,
                Dias = dias,
                Scope = scope.EsGerencia ? "gerencia" : "comercial",
                GeneradoEn = DateTime.UtcNow.ToString("O"),
            }
        };

        // The end bound is midnight UTC of tomorrow, so a window that ends before it fully
        // includes today; with dias = 30 the start is 30 days before that bound.
        var hoy = DateTime.UtcNow.Date.AddDays(1);
        var desde = hoy.AddDays(-dias);

        // ================================================================== VENTAS
        try
        {
            // Notices from the CRM dashboard are copied first, so they come before any notice
            // added by later sections.
            var dashboard = await _dash.GetDashboardAsync(scope.SoloDe, dias);
            foreach (var a in dashboard.Avisos) data.Meta.Avisos.Add(a);

            var kpis = dashboard.Kpis;
            data.Ventas.PipelineAbierto = kpis.PipelineValor;
            data.Ventas.ForecastPonderado = kpis.PipelineForecast;
            data.Ventas.GanadoValor = kpis.ValorGanadoUltimoMes;
            data.Ventas.GanadoCount = kpis.GanadosUltimoMes;
            data.Ventas.ProspectosActivos = kpis.ProspectosAbiertos;
            data.Ventas.ActividadesPendientes = kpis.ActividadesPendientes;
            data.Ventas.ActividadesVencidas = kpis.ActividadesVencidas;
            data.Ventas.PipelinePorEtapa = dashboard.PipelinePorEtapa
                .Select(e => new PanoramaEtapa { Etapa = e.Etapa, Conteo = e.Conteo, Valor = e.Valor })
                .ToList();
            data.Ventas.TopVendedores = dashboard.TopVendedores
                .Select(t => new PanoramaTopVendedor { Vendedor = t.Vendedor, Ganados = t.Ganados, Valor = t.Valor })
                .ToList();

            // Ticket counts come from the same dashboard call, so a failure there leaves both the
            // sales figures and these support figures empty.
            data.Soporte.TicketsAbiertos = kpis.TicketsAbiertos;
            data.Soporte.ResueltosHoy = kpis.TicketsResueltosHoy;
            data.Soporte.TicketsPorEstado = dashboard.TicketsPorEstado
                .Select(t => new PanoramaEstado { Estado = t.Estado, Conteo = t.Conteo })
                .ToList();
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Panorama: error cargando bloque de Ventas.");
            data.Meta.Avisos.Add("No se pudieron cargar los datos de Ventas.");
        }

        // Embudo de conversión por etapa (REUTILIZADO: IReportesAvanzadosService).
        try
        {
            // Unlike the other sections, the funnel takes explicit from/to dates rather than a day
            // count.
            var funnel = await _repAv.FunnelConversionAsync(desde, hoy, scope.SoloDe);
            // The conversion rate arrives as a non-double value and is cast to double for the
            // result.
            data.Ventas.Embudo = funnel.Select(f => new PanoramaEmbudoPaso
            {
                Etapa = f.Etapa,
                Nombre = f.Nombre,
                Conteo = f.Cantidad,
                TasaPct = (double)f.TasaConversion,
            }).ToList();
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Panorama: error cargando embudo.");
            data.Meta.Avisos.Add("No se pudo cargar el embudo de conversión.");
        }

        // Tendencia de pipeline (solo gerencia — requiere IReportesAvanzadosService).
        if (scope.EsGerencia)
        {
            try
            {
                // Only the day count is passed here, so the trend is not narrowed by SoloDe.
                var tendencia = await _repAv.TendenciaPipelineAsync(dias);
                data.Ventas.TendenciaPipeline = tendencia
                    .Select(t => new PanoramaPunto { Fecha = t.Fecha.ToString("yyyy-MM-dd"), Valor = t.Valor })
                    .ToList();
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Panorama: error cargando tendencia.");
                data.Meta.Avisos.Add("No se pudo cargar la tendencia del pipeline.");
            }
        }

        // ================================================================== SOPORTE
        // KPIs operativos (SLA / reabiertos / canales) — REUTILIZADO: IHelpDeskExtrasService.
        try
        {
            var raw = await _hd.KpisOperativosAsync(dias, scope.SoloDe);
            // The KPI result is read as a JSON tree rather than through typed properties; lookups
            // below are by exact, case-sensitive key name, and a missing key yields null.
            JsonNode? node = System.Text.Json.JsonSerializer.SerializeToNode((object?)raw);
            // Only an explicit false takes this branch; if hayDatos is absent the comparison is
            // null == false, which is false, so the figures are still read.
            if (node?["hayDatos"]?.GetValue<bool>() == false)
            {
                data.Meta.Avisos.Add("Aún no hay operación registrada en el sistema Cyterex para construir los indicadores.");
            }
            else if (node is not null)
            {
                // Compliance and first-response time stay null when missing, while the counts
                // below fall back to 0.
                data.Soporte.SlaCumplimientoPct = node["sla"]?["cumplimientoPct"]?.GetValue<double?>();
                data.Soporte.SlaVencido = node["sla"]?["vencido"]?.GetValue<int?>() ?? 0;
                data.Soporte.PrimeraRespuestaMin = node["sla"]?["primeraRespuestaMin"]?.GetValue<double?>();
                data.Soporte.Reabiertos = node["reabiertos"]?.GetValue<int?>() ?? 0;
                // AsArray throws if porCanal exists but is not an array; the catch below then
                // handles it.
                if (node["porCanal"]?.AsArray() is { } canales)
                {
                    // Null entries are skipped and a missing channel name is shown as "—".
                    data.Soporte.PorCanal = canales.Where(c => c != null).Select(c => new PanoramaCanal
                    {
                        Canal = c!["canal"]?.GetValue<string>() ?? "—",
                        Conteo = c["conteo"]?.GetValue<int?>() ?? 0,
                    }).ToList();
                }
            }
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Panorama: error cargando KPIs operativos.");
            // A failure here adds the same notice as the no-data case above, so the two cannot be
            // told apart from the notices alone.
            data.Meta.Avisos.Add("Aún no hay operación registrada en el sistema Cyterex para construir los indicadores.");
        }

        // CSAT — REUTILIZADO: IReportesAvanzadosService.
        try
        {
            var csat = await _repAv.CsatPromedioAsync(dias, scope.SoloDe);
            // A null average becomes 0, so "no ratings" and a real average of 0 look the same in
            // the output.
            data.Soporte.CsatPromedio = csat.HasValue ? (double)csat.Value : 0;
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Panorama: error cargando CSAT.");
            data.Meta.Avisos.Add("No se pudo calcular el índice de satisfacción (CSAT).");
        }

        // ================================================================== POST-VENTA
        if (scope.VeTodoPostVenta)
        {
            // Set before loading, so the section stays marked available even if both renewal loads
            // fail.
            data.PostVenta.Disponible = true;
            var vencimientos = new List<PanoramaVencimiento>();

            // Licencias (ventana 12 meses) — REUTILIZADO: ILicenciasRepository.
            try
            {
                // The list is materialised once so that Count and the loop below share the same
                // items.
                var licencias = (await _lic.ProximasAVencerAsync(365)).ToList();
                data.PostVenta.LicenciasPorVencer = licencias.Count;
                foreach (var l in licencias)
                {
                    vencimientos.Add(new PanoramaVencimiento
                    {
                        Tipo = "licencia",
                        Empresa = l.EmpresaRazon ?? "—",
                        Detalle = l.Producto + (string.IsNullOrWhiteSpace(l.NumeroSerie) ? "" : $" · Serie {l.NumeroSerie}"),
                        DiasRestantes = l.FechaVencimiento.HasValue
                            ? (int)(l.FechaVencimiento.Value.Date - DateTime.UtcNow.Date).TotalDays
                            : 0
                    });
                }

                // Entries and the count are already added before this call, so if it throws they
                // remain while the income is left out.
                var proyLic = await _licAv.IngresosProyectadosAsync(null);
                // The projection adds to whatever the property already holds and is rounded to one
                // decimal after each addition; licences run first and policies add on top.
                data.PostVenta.IngresoMensualProyectado = Math.Round(data.PostVenta.IngresoMensualProyectado + proyLic.IngresoMensual, 1);
                data.PostVenta.IngresoAnualProyectado = Math.Round(data.PostVenta.IngresoAnualProyectado + proyLic.IngresoAnual, 1);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Panorama: error cargando licencias.");
                data.Meta.Avisos.Add("No se pudieron cargar las licencias próximas a vencer.");
            }

            // Pólizas (ventana 12 meses) — REUTILIZADO: IPolizasAvanzadoService.
            try
            {
                // Same 365-day window as licences; here FechaVencimiento is always present, so
                // every policy gets a real day count.
                var polizas = (await _pol.ProximasAVencerAsync(365)).ToList();
                data.PostVenta.PolizasPorVencer = polizas.Count;
                foreach (var p in polizas)
                {
                    vencimientos.Add(new PanoramaVencimiento
                    {
                        Tipo = "poliza",
                        Empresa = p.EmpresaRazon ?? "—",
                        Detalle = string.IsNullOrWhiteSpace(p.Nombre) ? (p.TipoPoliza ?? "") : p.Nombre,
                        DiasRestantes = (int)(p.FechaVencimiento.Date - DateTime.UtcNow.Date).TotalDays
                    });
                }

                var proyPol = await _pol.IngresosProyectadosAsync(null);
                // For example, a licence total of 1200.0 plus a policy total of 350.25 gives
                // 1550.25, stored as 1550.2 or 1550.3 depending on Math.Round's default midpoint
                // mode.
                data.PostVenta.IngresoMensualProyectado = Math.Round(data.PostVenta.IngresoMensualProyectado + proyPol.TotalMensual, 1);
                data.PostVenta.IngresoAnualProyectado = Math.Round(data.PostVenta.IngresoAnualProyectado + proyPol.TotalAnual, 1);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Panorama: error cargando pólizas.");
                data.Meta.Avisos.Add("No se pudieron cargar las pólizas próximas a vencer.");
            }

            // Licences and policies are merged and sorted by days remaining, so overdue items come
            // first; OrderBy is stable, so on ties licences stay ahead of policies, and only the
            // 20 nearest are kept.
            data.PostVenta.ProximosVencimientos = vencimientos
                .OrderBy(x => x.DiasRestantes)
                .Take(20)
                .ToList();
        }

        // ================================================================== MARKETING
        if (scope.EsGerencia)
        {
            try
            {
                var emb = await _mkt.EmbudoAsync(dias);
                // Availability is set only after the funnel call succeeds, unlike post-sale, so a
                // failure leaves marketing marked unavailable.
                data.Marketing.Disponible = true;
                data.Marketing.TotalLeads = emb.TotalLeads;
                data.Marketing.TotalGanados = emb.TotalGanados;
                data.Marketing.TasaConversion = emb.TasaConversion;
                data.Marketing.PorCanal = emb.PorCanal.Select(c => new PanoramaCanalLead
                {
                    Canal = c.Canal,
                    Leads = c.Leads,
                    Ganados = c.Ganados,
                }).ToList();
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Panorama: error cargando marketing.");
                data.Meta.Avisos.Add("No se pudieron cargar los datos de Campañas y Marketing.");
            }
        }

        // No section exception reaches the caller; failures appear only as entries in Meta.Avisos.
        return data;
    }
}
