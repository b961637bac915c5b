using EnlaceComercialPro.Middleware;
using EnlaceSuite.Shared;
using System.Net.Http.Headers;

namespace EnlaceComercialPro.Services;

/// <summary>
/// BridgeHttpClientFactory — Factory multi-tenant para llamar al Bridge .NET 8.
///
/// <para>
/// Comportamiento:
/// <list type="bullet">
///   <item>Resuelve el endpoint del Bridge usando <see cref="BridgePoolRegistry"/> a partir
///         del tenant resuelto por <c>EmpresaCookieMiddleware</c> (extension <c>GetTenantId</c>).</item>
///   <item>Por request HTTP entrante con cookie <c>ECP_EmpresaId=X</c> → llama
///         <c>Bridge_X_port</c>.</item>
///   <item>Sin tenant resolvible (background jobs, login page anonima, etc.) → fallback al
///         endpoint default del registry (entry con <c>IsDefault=true</c> en <c>BridgePool[]</c>).</item>
///   <item>API key del Bridge se inyecta como <c>X-Bridge-Key</c> — idem para todos los tenants
///         (clave compartida por diseño, scope de seguridad LAN).</item>
/// </list>
/// </para>
///
/// <para>
/// Aislamiento fisico: el Bridge target corre con su propio LocalDB connection string
/// (apuntando a su BD respectiva) — un Portal X solo puede leer/escribir su empresa por diseño
/// del Bridge target, NO por respaldo del Portal. Esto reemplaza la fuga anterior.
/// </para>
/// </summary>
public class BridgeHttpClientFactory
{
    private readonly string _bridgeUrl;
    private readonly IHttpClientFactory _factory;
    private readonly IServiceProvider _serviceProvider;
    private readonly IConfiguration _configuration;
    private readonly IHttpContextAccessor _httpContextAccessor;
    private readonly BridgePoolRegistry _registry;
    private readonly ILogger<BridgeHttpClientFactory> _logger;

    public BridgeHttpClientFactory(
        IConfiguration configuration,
        IHttpClientFactory factory,
        IServiceProvider serviceProvider,
        IHttpContextAccessor httpContextAccessor,
        BridgePoolRegistry registry,
        ILogger<BridgeHttpClientFactory> logger)
    {
        _bridgeUrl = (configuration["AppSettings:BridgeUrl"] ?? "http://localhost:5001").TrimEnd('/');
        _factory = factory;
        _serviceProvider = serviceProvider;
        _configuration = configuration;
        _httpContextAccessor = httpContextAccessor;
        _registry = registry;
        _logger = logger;
    }

    private BridgePoolRegistry.BridgeEndpoint? ResolveEndpointForCurrentRequest()
    {
        var ctx = _httpContextAccessor.HttpContext;
        // Outside an HTTP request there is no context, so the tenant is null and Resolve falls
        // back to the default endpoint.
        string? tenantId = ctx != null ? ctx.GetTenantId() : null;
        try
        {
            // Resolve throws InvalidOperationException when the registry is empty or the tenant is
            // not registered. Any other exception propagates to the caller.
            return _registry.Resolve(tenantId);
        }
        catch (InvalidOperationException ex)
        {
            // Pool vacio (Persistent.json faltante o sin BridgePool[]).
            // Devolvemos null — Create entrega un HttpClient sentinel que responde 503.
            // Antes lanzaba y abortaba el request entero.
            _logger?.LogCritical(ex,
                "[BridgePool] Resolve fallo: registry vacio/sin default. tenantId='{TenantId}'. Caller recibira HttpClient sentinel con header {Header}=true.",
                tenantId, BridgePoolEmptyHeader);
            return null;
        }
    }

    /// <summary>
    /// Sentinel URL usado como BaseAddress cuando Resolve() devuelve null (pool vacio).
    /// El HttpClient se "dispara" via GetAsync(literal) o cae en el Send override
    /// y se devuelve 503 bounded atado al <see cref="BridgePoolEmptyHandler"/>.
    /// Http:// literal — Send override ignora la URL y respond 503 directo.
    /// </summary>
    public const string BridgePoolEmptySentinelUrl = "http://127.0.0.1:1/";

    /// <summary>
    /// Nombre del response header que SIEMPRE se inyecta cuando el caller pidio un
    /// cliente durante un estado de pool vacio. El middleware global
    /// <c>BridgePoolEmptyBackstopMiddleware</c> lo detecta y reescribe la response
    /// del controller a 503 — evitando el caso de "falso success" donde el cliente
    /// terminaria en :5001 con ERR_CONNECTION_REFUSED del propio Portal.
    /// </summary>
    public const string BridgePoolEmptyHeader = "X-Bridge-Pool-Empty";

    /// <summary>
    /// Each call resolves the endpoint again for the current request. The caller owns the returned
    /// client; the timeout defaults to 30 seconds.
    /// </summary>
    public HttpClient Create(TimeSpan? timeout = null)
    {
        var client = _factory.CreateClient("Bridge");
        var endpoint = ResolveEndpointForCurrentRequest();
        // Reached only when the registry holds no endpoint at all. The pooled client is disposed
        // and replaced with one whose handler answers 503 locally, so callers get a reply instead
        // of a refused connection.
        if (endpoint == null)
        {
            // Backstop — BridgePoolEmptyBackstopMiddleware detecta el
            // response header y reescribe response del controller a 503. Con esto el
            // cliente SIEMPRE recibe respuesta coherente (503 JSON), nunca un false
            // success ni un connection-refused del Portal.
            _logger?.LogCritical(
                "[BridgePool] Caller pidio HttpClient pero pool vacio. Devolviendo sentinel HttpClient (BridgePoolEmptyHandler → 503).");
            // Descartamos la instancia del factory y creamos una nueva
            // con el stub inyectado directo (sin factory).
            client.Dispose();
            // The stub overrides SendAsync and never calls the base, so it needs no inner handler.
            // The 50 ms timeout bounds the call even though no network is used, and the caller's
            // timeout is ignored on this path.
            var stub = new HttpClient(new BridgePoolEmptyHandler())
            {
                BaseAddress = new Uri(BridgePoolEmptySentinelUrl),
                Timeout = TimeSpan.FromMilliseconds(50),
            };
            // Marker header que el backstop middleware detecta para rewrite a 503.
            // El Add es no-fatal — si el handler dispara antes, igual la response sera 503.
            try { stub.DefaultRequestHeaders.Add(BridgePoolEmptyHeader, "true"); } catch { }
            return stub;
        }
        client.BaseAddress = new Uri(endpoint.BaseUrl + "/");
        client.Timeout = timeout ?? TimeSpan.FromSeconds(30);

        // API key del Bridge — encriptada en disco, desencriptada por ConfigurationExtensions
        // (fallback a appsettings estandar para casos donde no se importo desde Developer.json).
        string? bridgeApiKey = null;
        try
        {
            // The key is looked up in three places in order: the secure value, then the plain
            // setting, then the license service. Any exception leaves the key null instead of
            // failing Create.
            bridgeApiKey = _configuration.GetSecureValue("AppSettings:BridgeApiKey");
            if (string.IsNullOrWhiteSpace(bridgeApiKey))
            {
                // Fallback directo — algunos entornos pueden tener el valor en claro
                bridgeApiKey = _configuration["AppSettings:BridgeApiKey"];
            }
        }
        catch {}

        // NO hardcodear la master key como literal — buscarla en runtime desde
        // el .dat encriptado via ILicenseService. Si el dat no esta disponible aun (boot fresh
        // o master key no presente), bridgeApiKey queda null y el Bridge responde 401 explicit
        // en lugar de aceptar una clave hardcodeada.
        if (string.IsNullOrWhiteSpace(bridgeApiKey))
        {
            try
            {
                // The scope is created and disposed inside this block, so the license service
                // lives only for this lookup.
                using var scope = _serviceProvider.CreateScope();
                var licSvc = scope.ServiceProvider.GetRequiredService<ILicenseService>();
                licSvc.TryDecryptModuleAsset(
                    "MOD_PEDIDOS",
                    "SLn4Wb60nMpRl+o4bB0fFzK8B/Wjt6zfze9bYv3TYmbzW1+U3uSFSReqIc1Et6GW",
                    out bridgeApiKey);
            }
            catch { /* sin license service / dat indisponible → bridgeApiKey queda null */ }
        }

        // With no key found, the header is left off entirely rather than sent empty.
        if (!string.IsNullOrWhiteSpace(bridgeApiKey))
        {
            client.DefaultRequestHeaders.Add("X-Bridge-Key", bridgeApiKey);
        }

        // Headers con la BD y el tenant del endpoint resuelto.
        try
        {
            // Cada request del Bridge-T incluye el target DB explicito via header.
            if (!string.IsNullOrEmpty(endpoint.DbName))
                client.DefaultRequestHeaders.Add("X-Portal-DbName", endpoint.DbName);
            if (!string.IsNullOrEmpty(endpoint.DataSource))
                client.DefaultRequestHeaders.Add("X-Portal-DataSource", endpoint.DataSource);
            // This is the resolved endpoint's id. When the cookie tenant is unknown or absent,
            // that is the default company's id, not the cookie value.
            if (!string.IsNullOrEmpty(endpoint.EmpresaId))
                client.DefaultRequestHeaders.Add("X-Tenant-Id", endpoint.EmpresaId);
        }
        catch (Exception) { /* header opcional */ }

        return client;
    }

    /// <summary>
    /// Obtener la URL base del Bridge del tenant actual (endpoint activo del registry).
    /// </summary>
    public string BaseUrl => ResolveEndpointForCurrentRequest()?.BaseUrl
        ?? BridgePoolEmptySentinelUrl.TrimEnd('/');

    /// <summary>
    /// <see cref="DelegatingHandler"/> stub que responde HttpStatusCode.ServiceUnavailable
    /// inmediatamente. Usado por <see cref="BridgeHttpClientFactory.Create"/> cuando
    /// el pool del registry esta vacio (antes lanzaba InvalidOperationException).
    /// No establece red — corta de raiz el ConnectionRefused hacia :5001.
    /// </summary>
    internal sealed class BridgePoolEmptyHandler : DelegatingHandler
    {
        private const string ResponseJson = "{\"error\":\"pool_empty\",\"hint\":\"BridgePool[] vacio en appsettings.Persistent.json — admin debe configurar al menos una empresa o ejecutar Setup-BridgePool.ps1\"}";

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // The task completes synchronously. The marker is also set on the response, so it can
            // be detected from either the request or the response.
            var response = new HttpResponseMessage(System.Net.HttpStatusCode.ServiceUnavailable)
            {
                Content = new System.Net.Http.StringContent(ResponseJson, System.Text.Encoding.UTF8, "application/json"),
                RequestMessage = request,
                ReasonPhrase = "Bridge Pool Empty",
            };
            // Header marker para que el backstop middleware detecte el 503
            // y lo reescriba a la response del Controller. Idempotente / no-throw.
            try { response.Headers.Add(BridgePoolEmptyHeader, "true"); } catch { }
            return Task.FromResult(response);
        }
    }
}
