using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    // Constructor and fields of the controller, written from what its parts use; the class
    // attributes stand here once (the parts that repeated them had them removed).
    [Route("api/facturas-sdk")]
    [ApiController]
    [Authorize(Policy = "Interno")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        private readonly ILogger<FacturasSDKController> _logger;
        private readonly ICompanyContext _companyContext;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly IConfiguration _config;
        private readonly SchemaCacheService _schemaCache;
        private readonly IMemoryCache _memCache;

        private string _connectionString => _companyContext.ConnectionString;

        public FacturasSDKController(
            ILogger<FacturasSDKController> logger,
            ICompanyContext companyContext,
            BridgeHttpClientFactory bridgeFactory,
            IConfiguration config,
            SchemaCacheService schemaCache,
            IMemoryCache memCache)
        {
            _logger = logger;
            _companyContext = companyContext;
            _bridgeFactory = bridgeFactory;
            _config = config;
            _schemaCache = schemaCache;
            _memCache = memCache;
        }

        // The bridge's error text for the caller: trimmed and on one line, or the fallback when
        // the bridge sent none.
        private static string LimpiarMensajeBridge(string? mensaje, string porDefecto)
        {
            if (string.IsNullOrWhiteSpace(mensaje)) return porDefecto;
            return string.Join(" ", mensaje.Split(new[] { '\r', '\n', '\t' }, StringSplitOptions.RemoveEmptyEntries)).Trim();
        }
    }
}
