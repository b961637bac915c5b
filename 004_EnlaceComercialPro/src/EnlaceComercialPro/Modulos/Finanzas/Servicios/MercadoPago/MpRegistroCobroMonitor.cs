/*
 * Hosted background service that waits 30 seconds after start, then runs one round about every 60
 * seconds until the host stops. Each round goes through every registered bridge endpoint and
 * resolves that company's connection string. It skips a company when the string is unusable, when
 * the Mercado Pago node table is missing, or when payment collection is not configured. For the
 * remaining companies it reads the IDs of pending collections and hands each one to the
 * registration service, logging the outcome. An error in one company or one round is logged as a
 * warning and does not stop later work.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago
{
    /// <summary>Vigila cobros de Mercado Pago pendientes y los registra en Finanzas.</summary>
    public sealed class MpRegistroCobroMonitor : BackgroundService
    {
        /// <summary>
        /// The wait starts after a round ends, so rounds never overlap and the real period is 60
        /// seconds plus the time the round took.
        /// </summary>
        private static readonly TimeSpan RONDA = TimeSpan.FromSeconds(60);

        private readonly IServiceProvider _serviceProvider;
        private readonly ILogger<MpRegistroCobroMonitor> _logger;

        public MpRegistroCobroMonitor(IServiceProvider sp, ILogger<MpRegistroCobroMonitor> log)
        {
            _serviceProvider = sp;
            _logger = log;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // If the host stops during the 30-second startup delay, the service returns without
            // running any round.
            try { await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken); } catch { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                // Any exception that escapes a round is logged, and the loop goes on to the next
                // round.
                try { await RevisarPendientesAsync(stoppingToken); }
                catch (Exception ex) { _logger.LogWarning(ex, "[MpRegistroCobroMonitor] ronda"); }
                // Stopping during the wait throws, and the catch turns that into a clean exit from
                // the loop.
                try { await Task.Delay(RONDA, stoppingToken); } catch { break; }
            }
        }

        private async Task RevisarPendientesAsync(CancellationToken ct)
        {
            // A fresh scope per round means scoped services are resolved anew and disposed when
            // the round ends.
            using var scope = _serviceProvider.CreateScope();
            var registry    = scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>();
            var companyCtx  = scope.ServiceProvider.GetRequiredService<ICompanyContext>();
            var bridgeFactory = scope.ServiceProvider.GetRequiredService<BridgeHttpClientFactory>();

            foreach (var ep in registry.GetAll())
            {
                if (ct.IsCancellationRequested) break;

                string cs;
                // A company whose connection string cannot be resolved is skipped silently.
                try { cs = companyCtx.GetConnectionStringFor(ep.EmpresaId); }
                catch { continue; }
                // Blank strings, and strings that contain the invalid-tenant sentinel data source,
                // are skipped before any connection is opened.
                if (string.IsNullOrWhiteSpace(cs)
                    || cs.Contains(CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase))
                    continue;

                try
                {
                    List<int> ids;
                    using (var cn = new SqlConnection(cs))
                    {
                        await cn.OpenAsync(ct);

                        const string SQL_EXISTE =
                            "SELECT CASE WHEN OBJECT_ID(N'dbo.NodoMercadoPago',N'U') IS NOT NULL THEN 1 ELSE 0 END";
                        var existe = await cn.ExecuteScalarAsync<int>(SQL_EXISTE);
                        // The continue inside the using block still disposes the connection before
                        // moving to the next company.
                        if (existe == 0) continue;

                        var cfg = await MpRegistroCobro.LeerConfigAsync(cn);
                        // Registration goes ahead only if the config is ready, automatic
                        // registration is on, and a financial entity is set.
                        if (!cfg.Listo || !cfg.RegistroAutomatico || cfg.FinancialEntityID is null) continue;

                        const string SQL_PEND =
                            "SELECT PaymentID FROM dbo.MercadoPagoCobro WHERE Estado='pendiente'";
                        // The IDs are copied into a list so the connection can close before
                        // registering; each registration gets the connection string, not this
                        // connection.
                        ids = (await cn.QueryAsync<int>(SQL_PEND)).ToList();
                    }

                    foreach (var id in ids)
                    {
                        if (ct.IsCancellationRequested) break;
                        // The bridge client, with its 30-second timeout, is passed as a delegate
                        // instead of being created here.
                        var res = await MpRegistroCobro.RegistrarAsync(
                            cs,
                            () => bridgeFactory.CreateForEndpoint(
                                ep, TimeSpan.FromSeconds(30)),
                            id, "Verificacion", null, _logger, ct);
                        _logger.LogInformation(
                            "[MpRegistroCobroMonitor] Empresa={E} paymentId={P} ok={O} msg={M}",
                            ep.EmpresaId, id, res.Ok, res.Mensaje);
                    }
                }
                catch (Exception ex)
                {
                    // One company's failure is logged with its ID, and the loop moves on to the
                    // next company.
                    _logger.LogWarning(ex, "[MpRegistroCobroMonitor] Empresa={E}", ep.EmpresaId);
                }
            }
        }
    }
}
