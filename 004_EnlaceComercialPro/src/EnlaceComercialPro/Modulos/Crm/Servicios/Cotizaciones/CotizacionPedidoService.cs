/*
 * Keeps the quote-to-order service's dependencies in read-only fields set once by the constructor.
 * A nested disposable runs a command on a supplied connection, passing a key, when its scope ends.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    public partial class CotizacionPedidoService : ICotizacionPedidoService
    {
        private readonly ICrmDbContext                          _crm;
        private readonly IConnectionStringAccessor              _ecp;
        private readonly ICompanyContext                        _company;
        private readonly Microsoft.Extensions.Logging.ILogger<CotizacionPedidoService> _log;
        /// <summary>
        /// May be null, because the constructor parameter defaults to null, so any use of it needs
        /// a null check first.
        /// </summary>
        private readonly ILicenciasAvanzadoService              _licAv;

        public CotizacionPedidoService(
            ICrmDbContext                                       crm,
            IConnectionStringAccessor                           ecp,
            ICompanyContext                                     company,
            Microsoft.Extensions.Logging.ILogger<CotizacionPedidoService> log,
            ILicenciasAvanzadoService                           licAv = null)
        {
            _crm = crm;
            _ecp = ecp;
            _company = company;
            _log = log;
            _licAv = licAv;
        }

        /// <summary>
        /// Does not own the connection: it never opens or closes _cn, so the connection must stay
        /// open until Dispose runs.
        /// </summary>
        private sealed class LiberadorLock : IDisposable
        {
            private readonly IDbConnection _cn; private readonly string _key;
            private readonly Microsoft.Extensions.Logging.ILogger _logger;
            public LiberadorLock(IDbConnection cn, string key, Microsoft.Extensions.Logging.ILogger log)
            {
                this._cn = cn; this._key = key; this._logger = log;
            }
            public void Dispose()
            {
                try
                {
                    // The key goes in as Dapper parameter k, so the command text must refer to it
                    // by that name.
                    _cn.Execute("", new { k = _key });
                }
                catch (Exception ex) { _logger.LogWarning(ex, "", _key); }
            }
        }
    }
}
