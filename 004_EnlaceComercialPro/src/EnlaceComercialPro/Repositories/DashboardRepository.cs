/*
 * Reads dashboard figures from SQL Server through Dapper, opening a new connection in each public
 * method with the connection string of the current company context. Most methods choose a table
 * name with DetectarTablaXmlAsync, build optional customer filter fragments, splice both into SQL
 * templates from DashboardSqlQueries with string.Format, and pass month, year and customer id as
 * Dapper parameters. ObtenerMetricasAsync is the main path. On one connection it loads
 * current-period totals, then per-plant sales or top customers, the prior-year comparison, goals,
 * the prior-year balance and the monthly accumulation. The notice methods run the notice-table
 * migration before they read or save.
 */
using Dapper;
using EnlaceComercialPro.Constants;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Repositories
{
    /// <summary>
    /// Each public method owns a short-lived SqlConnection disposed by its using declaration.
    /// Dapper opens the closed connection on each call, so no method here calls Open.
    /// </summary>
    public class DashboardRepository : IDashboardRepository
    {
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// The connection string is read through the company context every time it is used, not
        /// cached. A connection always targets whichever company the context holds when the method
        /// runs.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        /// <summary>
        /// The constructor stores only the company context; nothing is read from configuration
        /// here.
        /// </summary>
        public DashboardRepository(IConfiguration configuration, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }
        /// <summary>
        /// Builds the current database name followed by ".pac.ElementosFE" and returns that
        /// three-part name only when it is one of a fixed set of known names, compared without
        /// regard to case. Any other database, or a null result, falls back to the two-part
        /// "pac.ElementosFE". The returned string is inserted into SQL text as placeholder {0}, so
        /// it must come only from this fixed set.
        /// </summary>
        private async Task<string> DetectarTablaXmlAsync(SqlConnection db)
        {
            var tablaActual = await db.QueryFirstOrDefaultAsync<string>("SELECT DB_NAME() + '.pac.ElementosFE'");
            if (tablaActual == null) return "pac.ElementosFE";
            var tablasPAC = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            {
                "pac.ElementosFE",
                "telcel.pac.ElementosFE",
                "tdr.pac.ElementosFE",
                "raicilla.pac.ElementosFE",
                "pac.ElementosFE_genericas"
            };
            // Example: if the current database name joined with the suffix is in the set, that
            // three-part name is used; a database named anything else yields "pac.ElementosFE".
            return tablasPAC.Contains(tablaActual) ? tablaActual : "pac.ElementosFE";
        }


        /// <summary>
        /// Delegates to ObtenerMetricasAsync with the same arguments and no other work.
        /// </summary>
        public async Task<DashboardMetrics> ObtenerDashboardInteligenteAsync(int mes, int anio, int? clienteId = null)
        {
            return await ObtenerMetricasAsync(mes, anio, clienteId);
        }

        public async Task<DashboardMetrics> ObtenerMetricasAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var xmlTable = await DetectarTablaXmlAsync(db);

            // Any supplied id adds the E.Cliente filter, including zero.
            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";
            // The P.CustomerID fragment is added only for a positive id, so an id of 0 filters the
            // E-based parts but not the P-based ones.
            var clienteFilterOP = clienteId.HasValue && clienteId.Value > 0 ? "AND P.CustomerID = @clienteId" : "";

            // Placeholders: {0} table name, {1} E filter, {2} P filter, {3} and {4} the E filter
            // with "E." swapped for the secondary and tertiary aliases, {5} the same filter on
            // "dbo.". When no customer is given every fragment is the empty string, so all Replace
            // calls also yield empty strings.
            var query = string.Format(DashboardSqlQueries.MetricsQueryTemplate, xmlTable, clienteFilter, clienteFilterOP,
                clienteFilter.Replace("E.", DashboardSqlQueries.AliasFiltroSecundario),
                clienteFilter.Replace("E.", DashboardSqlQueries.AliasFiltroTerciario),
                clienteFilter.Replace("E.", "dbo."));


            // clienteId is always sent as a parameter, even when null. It only matters when a
            // filter fragment references @clienteId.
            var metrics = await db.QueryFirstOrDefaultAsync<DashboardMetrics>(query, new { mes, anio, clienteId });

            // With a customer chosen, the top list becomes that customer's plants instead of a
            // ranking of customers. No top-8 cap is applied on this path.
            if (clienteId.HasValue)
            {
                // Runs on its own connection, separate from db.
                var ventasPlantas = await ObtenerVentasPorPlantaAsync(clienteId.Value, mes, anio);
                foreach (var planta in ventasPlantas)
                {
                    // Both bars are set to 100 and both amounts to the same plant total, so
                    // invoiced and receipt bars render equal for every plant.
                    metrics.TopClientesUnified.Add(new TopClienteUnified
                    {
                        Nombre = planta.Planta,
                        MontoFactura = planta.Monto,
                        MontoCR = planta.Monto, // Como estamos filtrando por la misma entidad, coincide
                        PorcentajeFactura = 100.0,
                        PorcentajeCR = 100.0
                    });
                }
            }
            else
            {
                // Only the invoice ranking depends on the detected table; the receipt ranking
                // below uses a fixed query.
                var queryTopClientes = string.Format(DashboardSqlQueries.TopClientesQuery, xmlTable);
                metrics.TopClientes = (await db.QueryAsync<TopClienteItem>(queryTopClientes, new { mes, anio })).ToList();

                if (metrics.TopClientes.Any())
                {
                    // Bars are scaled against the largest amount. Example: amounts 500 and 250
                    // give 100 and 50.
                    var max = metrics.TopClientes.Max(x => x.Monto);
                    // A largest amount of 0 is replaced by 1 because decimal division by zero
                    // throws. With all amounts 0, every percentage comes out 0.
                    if (max == 0) max = 1;
                    metrics.TopClientes.ForEach(x => x.PorcentajeRelativo = (double)((x.Monto / max) * 100));
                }

                // Clientes por Contra-recibo (Financial)
                var queryTopCR = DashboardSqlQueries.TopCRQuery;
                // Receipt-based customers are ranked separately from invoice-based ones.
                metrics.TopClientesCR = (await db.QueryAsync<TopClienteItem>(queryTopCR, new { mes, anio })).ToList();

                // Normalizar montos CR para que la barra sea proporcional al monto CR (no a factura)
                var maxCR = metrics.TopClientesCR.Any() 
                    ? metrics.TopClientesCR.Max(x => x.Monto) 
                    : 1m;
                // The same zero guard as the invoice ranking, applied to receipt amounts. An empty
                // list already starts at 1.
                if (maxCR == 0) maxCR = 1;
                foreach (var cr in metrics.TopClientesCR)
                    cr.PorcentajeRelativo = (double)((cr.Monto * 100) / maxCR);

                // Combinar en lista unificada
                var unionIds = metrics.TopClientes.Select(x => x.BusinessEntityID)
                    .Union(metrics.TopClientesCR.Select(x => x.BusinessEntityID))
                    .Distinct();

                // One entry per customer id found in either list, so a customer present in only
                // one ranking still appears, with zeros on the missing side.
                foreach (var id in unionIds)
                {
                    // Ids are expected to be unique within each list; FirstOrDefault takes the
                    // first match if not.
                    var topF = metrics.TopClientes.FirstOrDefault(x => x.BusinessEntityID == id);
                    var topCR = metrics.TopClientesCR.FirstOrDefault(x => x.BusinessEntityID == id);
                    
                    // The invoice name wins when both lists have the customer. Each percentage
                    // stays relative to its own list's maximum, not to a shared scale.
                    metrics.TopClientesUnified.Add(new TopClienteUnified
                    {
                        BusinessEntityID = id,
                        Nombre = topF?.Nombre ?? topCR?.Nombre,
                        MontoFactura = topF?.Monto ?? 0,
                        MontoCR = topCR?.Monto ?? 0,
                        PorcentajeFactura = topF?.PorcentajeRelativo ?? 0,
                        PorcentajeCR = topCR?.PorcentajeRelativo ?? 0
                    });
                }

                // Limitar a los Top 8 más relevantes (por monto facturado)
                metrics.TopClientesUnified = metrics.TopClientesUnified
                    .OrderByDescending(x => x.MontoFactura)
                    .Take(8)
                    .ToList();
            }



            // Año anterior para la comparativa
            var mesAnteriorAnio = anio - 1;

            // ===== COMPARATIVA MTD: Mismo mes del año anterior =====
            metrics.EsComparativoMTD = mes == DateTime.Today.Month
                                    && anio == DateTime.Today.Year;

            // When not in MTD mode the format string is empty, so each string.Format below returns
            // an empty string and the template receives no clause.
            var mtdFormato = metrics.EsComparativoMTD ? DashboardSqlQueries.MtdClauseFormat : "";

            // The same MTD format is filled three times, with the table name, the payments column
            // and the operations column, so each source restricts its own date column.
            var queryAnteriorAnio = string.Format(DashboardSqlQueries.PreviousYearMetricsTemplate, xmlTable,
                string.Format(mtdFormato, xmlTable), clienteFilter,
                string.Format(mtdFormato, DashboardSqlQueries.MtdColumnaPagos),
                string.Format(mtdFormato, DashboardSqlQueries.MtdColumnaOperaciones), clienteFilterOP);

            // Dapper maps the four result columns to the tuple by position, so the template's
            // column order must be sales, collected, expenses, purchases. With no row the tuple is
            // all zeros.
            var resultadoAnioAnterior = await db.QueryFirstOrDefaultAsync<(decimal Ventas, decimal Cobrado, decimal Gastos, decimal Compras)>(queryAnteriorAnio, new
            {
                mes,
                anioAnt = mesAnteriorAnio,
                clienteId
            });

            metrics.VentasMesAnteriorAnio = resultadoAnioAnterior.Ventas;
            metrics.CobranzaMesAnteriorAnio = resultadoAnioAnterior.Cobrado;
            metrics.GastosMesAnteriorAnio = resultadoAnioAnterior.Gastos;
            metrics.ComprasMesAnteriorAnio = resultadoAnioAnterior.Compras;



            // ===== Metas configurables =====
            // Leer metas configuradas; si no existen, usar fallback +2%
            var metaVentasRaw = await db.QueryFirstOrDefaultAsync<string>(DashboardSqlQueries.MetaVentasQuery);

            // A configured goal is used only when it parses with the current culture and is above
            // zero; blank, unparsable, zero or negative values fall through to the fallback.
            if (!string.IsNullOrWhiteSpace(metaVentasRaw) && decimal.TryParse(metaVentasRaw, out var metaVentasConfigurada) && metaVentasConfigurada > 0)
            {
                metrics.MetaVentasMes = metaVentasConfigurada;
                metrics.MetaVentasManual = true;
            }
            else
            {
                // Fallback goal is 2% above the same month last year. Example: 100,000 last year
                // gives a goal of 102,000; zero last year gives zero.
                metrics.MetaVentasMes = metrics.VentasMesAnteriorAnio * 1.02m;
                // The flag tells consumers whether the goal was configured or derived.
                metrics.MetaVentasManual = false;
            }

            // Collections goal follows the same parse-and-fallback rule as the sales goal.
            var metaCobranzaRaw = await db.QueryFirstOrDefaultAsync<string>(DashboardSqlQueries.MetaCobranzaQuery);

            if (!string.IsNullOrWhiteSpace(metaCobranzaRaw) && decimal.TryParse(metaCobranzaRaw, out var metaCobranzaConfigurada) && metaCobranzaConfigurada > 0)
            {
                metrics.MetaCobranzaMes = metaCobranzaConfigurada;
                metrics.MetaCobranzaManual = true;
            }
            else
            {
                // Example: 50,000 collected last year gives a 51,000 goal.
                metrics.MetaCobranzaMes = metrics.CobranzaMesAnteriorAnio * 1.02m;
                metrics.MetaCobranzaManual = false;
            }

            // --- Saldo Total CxC de AÑO ANTERIOR ---
            var sqlSaldoTotalAnioAnterior = string.Format(DashboardSqlQueries.SaldoTotalAnioAnteriorQueryTemplate, clienteFilter.Replace("E.", "dbo."));
            // The filter uses the "dbo." prefix instead of "E.", matching how the template names
            // its table.
            metrics.SaldoTotalCRAnioAnterior = await db.ExecuteScalarAsync<decimal>(sqlSaldoTotalAnioAnterior, new { mes, anioAnt = mesAnteriorAnio, clienteId });


            // Acumulado mensual de ventas del año actual
            var queryAcumulado = string.Format(DashboardSqlQueries.MonthlyAccumulationQueryTemplate, xmlTable, clienteFilter, clienteFilterOP);
            // Returns only months present in the data, filtered by year and customer, not by the
            // requested month.
            var acumulado = await db.QueryAsync<MonthlyAccumulation>(queryAcumulado, new { anio, clienteId });
            metrics.AcumuladoMensual = acumulado.ToList();

            // Index 0 is empty so a month number 1–12 maps directly to its abbreviation without
            // subtracting 1.
            var nombresMeses = new[] { "", "Ene", "Feb", "Mar", "Abr", "May", "Jun", "Jul", "Ago", "Sep", "Oct", "Nov", "Dic" };
            foreach (var m in metrics.AcumuladoMensual)
            {
                // Month values outside 1–12 leave NombreMes unset rather than failing.
                if (m.Mes >= 1 && m.Mes <= 12)
                    m.NombreMes = nombresMeses[m.Mes];
            }

            return metrics;
        }

        /// <summary>
        /// Combines three sources: totals from one query on this connection, then invoice movements
        /// and active notices, each from a call that opens its own connection.
        /// </summary>
        public async Task<DashboardClienteMetrics> ObtenerMetricasClienteAsync(int clienteId, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);

            var metrics = new DashboardClienteMetrics();

            var xmlTable = await DetectarTablaXmlAsync(db);

            // 1. Metricas Facturadas y Timbradas (XML)
            var queryFacturas = string.Format(DashboardSqlQueries.ClienteFacturasQueryTemplate, xmlTable);

            // The result is dynamic, so column names in the template must match Facturado,
            // Pendiente, CRPendiente and Vencido exactly.
            var resultF = await db.QueryFirstOrDefaultAsync<dynamic>(queryFacturas, new { clienteId, mes, anio });
            if (resultF != null)
            {
                // Null columns become 0, so a customer with no activity shows zeros instead of
                // failing.
                metrics.FacturadoMes = resultF.Facturado ?? 0m;
                metrics.SaldoPendiente = resultF.Pendiente ?? 0m;
                // Unlike the other three fields this falls back to an integer 0, since it holds a
                // count.
                metrics.ContraRecibosPendientes = resultF.CRPendiente ?? 0;
                metrics.TotalVencido = resultF.Vencido ?? 0m;
            }

            // 2. Ultimos Movimientos (Facturas XML + CR Financiero)
            var movimientos = await ObtenerFacturasClienteAsync(clienteId, mes, anio);
            // Movements cover the same customer, month and year as the totals above.
            metrics.MovimientosRecientes = movimientos.ToList();

            // 3. Avisos Activos
            var avisos = await ObtenerAvisosActivosAsync();
            // This call also runs the notice-table migration first.
            metrics.Avisos = avisos.ToList();

            return metrics;
        }



        public async Task<IEnumerable<ChartDataPoint>> ObtenerDatosGraficaAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var xmlTable = await DetectarTablaXmlAsync(db);
            // Here the operations filter uses OP.BusinessEntityID and is added for any supplied
            // id, including 0.
            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";
            var clienteFilterOP = clienteId.HasValue ? "AND OP.BusinessEntityID = @clienteId" : "";

            var queryGrafica = string.Format(DashboardSqlQueries.ChartDataQueryTemplate, xmlTable, clienteFilter, clienteFilterOP);

            return await db.QueryAsync<ChartDataPoint>(queryGrafica, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerMovimientosRecientesAsync(int mes, int anio, int? clienteId = null)
        {
            return await Task.FromResult(Enumerable.Empty<MovimientoReciente>());
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasClienteAsync(int idCliente, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);
            var xmlTable = await DetectarTablaXmlAsync(db);

            // The table name fills both {0} and {1}, so the template reads it in two places.
            var query = string.Format(DashboardSqlQueries.ClienteFacturasTableQueryTemplate, xmlTable, xmlTable);

            // The parameter is named idCliente here, so the template must use @idCliente.
            return await db.QueryAsync<MovimientoReciente>(query, new { idCliente, mes, anio });
        }

        /// <summary>
        /// Ventas por planta para un cliente específico.
        /// </summary>
        public async Task<IEnumerable<TopPlantaItem>> ObtenerVentasPorPlantaAsync(int idCliente, int mes, int anio)
        {
            using var db = new SqlConnection(_connectionString);

            var query = DashboardSqlQueries.ClienteVentasPorPlantaQueryTemplate;

            // The query needs no table name, so it is run as-is with the three parameters.
            return await db.QueryAsync<TopPlantaItem>(query, new { idCliente, mes, anio });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var xmlTable = await DetectarTablaXmlAsync(db);
            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            // {0} table name, {1} E filter, {2} the filter on the secondary alias.
            var query = string.Format(DashboardSqlQueries.ClienteFacturasPeriodoQueryTemplate, xmlTable, clienteFilter,
                clienteFilter.Replace("E.", DashboardSqlQueries.AliasFiltroSecundario));


            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerCanceladasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            // No table name is needed, so the E filter is {0} and its secondary-alias form is {1}.
            var query = string.Format(DashboardSqlQueries.ClienteFacturasCanceladasPeriodoQueryTemplate, clienteFilter,
                clienteFilter.Replace("E.", DashboardSqlQueries.AliasFiltroSecundario));

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFraudesPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var xmlTable = await DetectarTablaXmlAsync(db);
            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            var query = string.Format(DashboardSqlQueries.ClienteFacturasFraudePeriodoQueryTemplate, xmlTable, clienteFilter,
                clienteFilter.Replace("E.", DashboardSqlQueries.AliasFiltroSecundario));

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerNotasCreditoPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            // The replacement searches for the secondary alias text, not "E.", so the second
            // placeholder differs from {0} only when that alias text occurs in the filter.
            var query = string.Format(DashboardSqlQueries.ClienteNotasCreditoPeriodoQueryTemplate, clienteFilter,
                clienteFilter.Replace(DashboardSqlQueries.AliasFiltroSecundario, DashboardSqlQueries.AliasNotasCredito));

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerPagosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";
            // Customer payments are filtered both by E.Cliente and by OP.BusinessEntityID, fed
            // into {0} and {1}.
            var clienteFilterOP = clienteId.HasValue ? "AND OP.BusinessEntityID = @clienteId" : "";

            var query = string.Format(DashboardSqlQueries.PagosPeriodoQueryTemplate, clienteFilter, clienteFilterOP);

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerPagosProveedoresPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";
            var clienteFilterOP = clienteId.HasValue ? "AND OP.BusinessEntityID = @clienteId" : "";

            var query = string.Format(DashboardSqlQueries.PagosProveedoresPeriodoQueryTemplate, clienteFilter, clienteFilterOP);

            // Any exception from opening the connection or running the query is caught and turned
            // into an empty list, so callers see the same result for a failure as for a month with
            // no payments.
            try {
                return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
            } catch {
                return new List<MovimientoReciente>(); // Fallback si la consulta falla
            }
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerGastosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            // Only one placeholder: the E filter.
            var query = string.Format(DashboardSqlQueries.GastosPeriodoQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerComprasPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";

            // Same single-placeholder pattern as expenses.
            var query = string.Format(DashboardSqlQueries.ComprasPeriodoQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerXmlIngresosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            // As in ObtenerMetricasAsync, the P.CustomerID filter applies only to a positive id; 0
            // or null returns all customers.
            var clienteFilter = clienteId.HasValue && clienteId.Value > 0 ? "AND P.CustomerID = @clienteId" : "";

            var query = string.Format(DashboardSqlQueries.XmlIngresosPeriodoQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerXmlPagosPeriodoAsync(int mes, int anio, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            // Same positive-id rule as the income listing.
            var clienteFilter = clienteId.HasValue && clienteId.Value > 0 ? "AND P.CustomerID = @clienteId" : "";

            var query = string.Format(DashboardSqlQueries.XmlPagosPeriodoQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { mes, anio, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerFacturasPorPagoAsync(int financialOperationId, int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            var xmlTable = await DetectarTablaXmlAsync(db);

            // Only the table name is formatted in; the payment and customer are passed as
            // parameters without any filter text added here.
            var query = string.Format(DashboardSqlQueries.FacturasPorPagoQueryTemplate, xmlTable);

            return await db.QueryAsync<MovimientoReciente>(query, new { financialOperationId, clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVencidoCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            // Receipt queries filter on OH.BusinessEntityID rather than E.Cliente.
            var clienteFilter = clienteId.HasValue ? "AND OH.BusinessEntityID = @clienteId" : "";
            // No month or year: the overdue detail is built only from the customer filter.
            var query = string.Format(DashboardSqlQueries.VencidoCRDetalleQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVencidoFacturasDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);
            var xmlTable = await DetectarTablaXmlAsync(db);
            
            var clienteFilter = clienteId.HasValue ? "AND E.Cliente = @clienteId" : "";
            // Overdue invoices need the detected table at {0} and the E filter at {1}.
            var query = string.Format(DashboardSqlQueries.VencidoFacturasDetalleQueryTemplate, xmlTable, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerVigenteCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND OH.BusinessEntityID = @clienteId" : "";
            // Same OH filter and parameters as the overdue receipt detail.
            var query = string.Format(DashboardSqlQueries.VigenteCRDetalleQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { clienteId });
        }

        public async Task<IEnumerable<MovimientoReciente>> ObtenerTotalCRDetalleAsync(int? clienteId = null)
        {
            using var db = new SqlConnection(_connectionString);

            var clienteFilter = clienteId.HasValue ? "AND OH.BusinessEntityID = @clienteId" : "";
            // Same pattern again, covering all receipts rather than only current or overdue ones.
            var query = string.Format(DashboardSqlQueries.TotalCRDetalleQueryTemplate, clienteFilter);

            return await db.QueryAsync<MovimientoReciente>(query, new { clienteId });
        }

        public async Task<IEnumerable<Aviso>> ObtenerAvisosActivosAsync()
        {
            using var db = new SqlConnection(_connectionString);
            // The migration runs on every call before the read, so the query never hits a missing
            // table.
            await EnsureAvisosTableAsync(db);

            var query = DashboardSqlQueries.ActiveAvisosQuery;
            return await db.QueryAsync<Aviso>(query);
        }

        public async Task<IEnumerable<Aviso>> ObtenerTodosLosAvisosAsync()
        {
            using var db = new SqlConnection(_connectionString);
            // Same migration-first order as the active-notice query.
            await EnsureAvisosTableAsync(db);

            var query = DashboardSqlQueries.AllAvisosQuery;
            return await db.QueryAsync<Aviso>(query);
        }

        public async Task<int> GuardarAvisoAsync(Aviso aviso)
        {
            using var db = new SqlConnection(_connectionString);
            await EnsureAvisosTableAsync(db);

            // An Id above 0 means an existing notice; 0 or negative means a new one.
            if (aviso.Id > 0)
            {
                var updateQuery = DashboardSqlQueries.AvisoUpdateQuery;
                // The whole Aviso object is the parameter source, so its property names must match
                // the query's parameters.
                await db.ExecuteAsync(updateQuery, aviso);
                // Returns the given Id whether or not any row was updated.
                return aviso.Id;
            }
            else
            {
                var insertQuery = DashboardSqlQueries.AvisoInsertQuery;
                // QuerySingleAsync requires exactly one returned row, so the insert query must
                // select the new id and throws if it returns none or several.
                return await db.QuerySingleAsync<int>(insertQuery, aviso);
            }
        }

        public async Task<bool> EliminarAvisoAsync(int id)
        {
            // Unlike the other notice methods, delete does not run the migration first.
            using var db = new SqlConnection(_connectionString);

            var query = DashboardSqlQueries.AvisoDeleteQuery;
            var filasAfectadas = await db.ExecuteAsync(query, new { id });
            // False when no row had that id, true when at least one was removed.
            return filasAfectadas > 0;
        }

        private async Task EnsureAvisosTableAsync(SqlConnection db)
        {
            // Runs the migration script on the caller's connection; the migration text must do
            // nothing harmful when the table already exists, since every read or save calls it.
            await db.ExecuteAsync(DashboardSqlQueries.AvisosTableMigration);
        }
    }
}
