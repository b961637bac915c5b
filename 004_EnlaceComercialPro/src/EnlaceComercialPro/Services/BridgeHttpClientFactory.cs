/*
 * Chooses the bridge service behind each outgoing HttpClient from the tenant tied to the current
 * request. Create asks the tenant middleware for the company id and resolves it through the pool
 * registry. With no endpoint, the client's terminal handler answers 503 without touching the
 * network. An unhealthy endpoint gets a similar client that names the company and port. A healthy
 * endpoint gets the named "Bridge" client with base address, timeout, API key and company headers
 * applied. CreateForEndpoint skips resolution and health checks, and CreateForDefaultBridge always
 * targets the configured default URL.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using System.Net.Http.Headers;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Fabrica HttpClient hacia el Bridge API.
    ///
    /// Pool multi-empresa:
    ///   Si el request actual tiene empresa resuelta (TenantBridgeMiddleware), las
    ///   llamadas se dirigen al bridge de esa empresa via BridgePoolRegistry.
    ///   Si no hay endpoint resuelto o su bridge no está sano, se devuelve un cliente
    ///   fail-closed que responde 503 con el header X-Bridge-Pool-Empty.
    /// </summary>
    public class BridgeHttpClientFactory
    {
        private readonly string _bridgeBaseUrl;
        private readonly IHttpClientFactory _factory;
        private readonly IServiceProvider _serviceProvider;
        private readonly IConfiguration _configuration;
        private readonly IHttpContextAccessor _httpContextAccessor;
        private readonly BridgePoolRegistry _registry;
        private readonly Microsoft.Extensions.Logging.ILogger<BridgeHttpClientFactory> _logger;

        public BridgeHttpClientFactory(
            IConfiguration configuration,
            IHttpClientFactory factory,
            IServiceProvider serviceProvider,
            IHttpContextAccessor httpContextAccessor,
            BridgePoolRegistry registry,
            Microsoft.Extensions.Logging.ILogger<BridgeHttpClientFactory> logger)
        {
            _bridgeBaseUrl = (configuration["enlace_bridge_url"] ?? "http://localhost:5052").TrimEnd('/');
            _factory = factory;
            _serviceProvider = serviceProvider;
            _configuration = configuration;
            _httpContextAccessor = httpContextAccessor;
            _registry = registry;
            _logger = logger;
        }

        /// <summary>
        /// Resuelve el endpoint del bridge para la sesión actual en base a la empresa
        /// resuelta por TenantBridgeMiddleware.
        /// </summary>
        private BridgePoolRegistry.BridgeEndpoint? ResolveCurrentEndpoint()
        {
            // HttpContext is null outside a request, such as in a background task, and then
            // empresaId is null.
            var ctx = _httpContextAccessor.HttpContext;
            var empresaId = ctx != null ? TenantBridgeMiddleware.GetEmpresaId(ctx) : null;
            // Si no hay empresa ligada a la sesión Y el usuario está autenticado, fail-closed.
            if (string.IsNullOrWhiteSpace(empresaId) && TenantBridgeMiddleware.IsAuthenticatedUser(ctx!))
                return null;
            // A blank company id reaches the registry only for a session that is not
            // authenticated; an authenticated session without one has already returned null.
            try
            {
                return _registry.Resolve(empresaId);
            }
            catch (InvalidOperationException ex)
            {
                // Only InvalidOperationException from the registry becomes null; any other
                // exception reaches the caller of Create or BaseUrl.
                _logger?.LogWarning(ex, "Pool: fail-closed — ninguna empresa activa para la sesión actual ({EmpresaId}, {Header})",
                    empresaId, BridgePoolEmptyHeader);
                return null;
            }
        }

        public HttpClient Create(TimeSpan? timeout = null)
        {
            var name = "Bridge";
            var endpoint = ResolveCurrentEndpoint();

            // The pooled client is created before the route is known, so both fail-closed routes
            // dispose it before returning a client of their own.
            var http = _factory.CreateClient(name);

            if (endpoint == null)
            {
                // Fail-closed: sin empresa asignada o sin pool disponible, NO caemos al bridge
                // por defecto — eso filtraría datos de otra empresa. Devolvemos 503 + header.
                var ctx2 = _httpContextAccessor.HttpContext;
                // Both branches end in the same fail-closed client; the authentication check only
                // chooses between an error log and a debug log.
                if (TenantBridgeMiddleware.IsAuthenticatedUser(ctx2!))
                {
                    _logger?.LogError("BridgeHttpClientFactory.Create: empresa no resuelta para la sesión autenticada → fail-closed");
                }
                else
                {
                    _logger?.LogDebug("BridgeHttpClientFactory.Create: servicio sin sesión → bridge por defecto");
                }
                // Liberar el HttpClient del factory antes de crear el handler terminal,
                // para no acumular sockets ociosos por request en el camino fail-closed.
                http.Dispose();
                // The handler overrides SendAsync without calling the base, so its missing inner
                // handler is never used and no request leaves the process. The caller's timeout is
                // ignored here and fixed at 15 seconds.
                var failClientAuth = new HttpClient(new BridgePoolEmptyHandler())
                {
                    BaseAddress = new Uri(BridgePoolEmptySentinelUrl),
                    Timeout = TimeSpan.FromSeconds(15)
                };
                // The marker is also set as a default request header, alongside the same header
                // the handler puts on every response.
                try { failClientAuth.DefaultRequestHeaders.Add(BridgePoolEmptyHeader, "User+Endpoint"); } catch { }
                return failClientAuth;
            }

            // endpoint != null: la sesión tiene empresa asignada, pero su bridge puede
            // estar caído. Fail-closed con 503.
            if (!endpoint.IsHealthy)
            {
                // Here the endpoint is known but reported unhealthy, so its company id and port go
                // into both the log and the response body.
                _logger?.LogWarning("BridgeHttpClientFactory.Create: empresa {EmpresaId} (puerto {Port}) sin salud → fail-closed",
                    endpoint.EmpresaId, endpoint.Port);
                // Liberar el HttpClient del factory antes de crear el handler terminal.
                http.Dispose();
                // BaseAddress points at the real bridge so request URIs resolve normally, but the
                // terminal handler answers every call itself.
                var failClientUnhealthy = new HttpClient(new BridgePoolEmptyEndpointHandler(endpoint.EmpresaId, endpoint.Port))
                {
                    BaseAddress = new Uri($"{endpoint.BaseUrl}/"),
                    Timeout = TimeSpan.FromSeconds(15)
                };
                try { failClientUnhealthy.DefaultRequestHeaders.Add("X-Bridge-Pool-Empty", "User+Endpoint"); } catch { }
                return failClientUnhealthy;
            }
            // Only the healthy route reaches this line; the timeout is the caller's, or 60
            // seconds.
            ApplyEndpoint(http, endpoint, timeout);
            return http;
        }

        /// <summary>CreateForEndpoint: versión que recibe un endpoint específico.</summary>
        public HttpClient CreateForEndpoint(BridgePoolRegistry.BridgeEndpoint endpoint, TimeSpan? timeout = null)
        {
            // There is no tenant or health check here: the caller picks the endpoint and gets a
            // live client even if that bridge is unhealthy.
            var http = _factory.CreateClient("Bridge");
            ApplyEndpoint(http, endpoint, timeout);
            return http;
        }

        /// <summary>
        /// Variante que fuerza SIEMPRE el bridge POR DEFECTO del appsettings, ignorando
        /// el pool multi-empresa.
        /// </summary>
        public HttpClient CreateForDefaultBridge(TimeSpan? timeout = null)
        {
            var http = _factory.CreateClient("Bridge");
            // Always the configured default URL, regardless of session or pool state.
            http.BaseAddress = new Uri($"{_bridgeBaseUrl}/");
            http.Timeout = timeout ?? TimeSpan.FromSeconds(60);

            string? bridgeKey = null;
            try
            {
                // Same lookup as the first two steps of ApplyEndpoint but without the license
                // fallback, so with no configured key the request carries no X-API-KEY.
                bridgeKey = _configuration.GetConnectionString("enlace_bridge_api_key");
                if (string.IsNullOrWhiteSpace(bridgeKey))
                    bridgeKey = _configuration["enlace_bridge_api_key"];
            }
            catch { }

            if (!string.IsNullOrWhiteSpace(bridgeKey))
                http.DefaultRequestHeaders.Add("X-API-KEY", bridgeKey);

            return http;
        }

        /// <summary>API key del bridge configurada (null si no hay).</summary>
        public string? ApiKey => new[] { _configuration.GetConnectionString("enlace_bridge_api_key"), _configuration["enlace_bridge_api_key"] }.FirstOrDefault(k => !string.IsNullOrWhiteSpace(k));
        public HttpClient CreateBridgeClient() => Create();
        public HttpClient CreateTimbrarClient() => Create(TimeSpan.FromMinutes(5));

        /// <summary>URL del bridge resuelto para la sesión actual, útil para tests/diagnóstico.</summary>
        public string BaseUrl => ResolveCurrentEndpoint()?.BaseUrl ?? BridgePoolEmptySentinelUrl.TrimEnd('/');

        /// <summary>URL centinela devuelta cuando el pool está vacío.</summary>
        public static readonly string BridgePoolEmptySentinelUrl = "http://bridge-pool-empty.invalid/";
        /// <summary>
        /// The unhealthy route and its handler spell this header name as a literal, so renaming it
        /// requires changing those literals too.
        /// </summary>
        public static readonly string BridgePoolEmptyHeader = "X-Bridge-Pool-Empty";

        // ------------------------------------------------------------
        // Aplica las cabeceras y config de un endpoint específico a un HttpClient.
        // ------------------------------------------------------------
        private void ApplyEndpoint(HttpClient http, BridgePoolRegistry.BridgeEndpoint endpoint, TimeSpan? timeout)
        {
            // The trailing slash makes relative request paths append to the endpoint URL instead
            // of replacing its last segment.
            http.BaseAddress = new Uri($"{endpoint.BaseUrl}/");
            http.Timeout = timeout ?? TimeSpan.FromSeconds(60);

            // 1) Api key del bridge desde la configuración.
            string? bridgeKey = null;
            try
            {
                // Key precedence is the connection string, then the top-level setting, then the
                // license asset. An exception in any step leaves the key unset for the next step
                // to try.
                bridgeKey = _configuration.GetConnectionString("enlace_bridge_api_key");
                if (string.IsNullOrWhiteSpace(bridgeKey))
                    bridgeKey = _configuration["enlace_bridge_api_key"];
            }
            catch { /* ignore */ }

            // 2) Si no está configurada, se toma del asset de licencia del módulo.
            if (string.IsNullOrWhiteSpace(bridgeKey))
            {
                try
                {
                    // ILicenseService comes from a fresh scope, so it resolves even when no
                    // request scope exists; the scope is disposed right after the call.
                    using var scope = _serviceProvider.CreateScope();
                    var license = scope.ServiceProvider.GetRequiredService<EnlaceComercialPro.Services.ILicenseService>();
                    license.TryDecryptModuleAsset("usuario", "licenciaitsm.lic", out bridgeKey);
                }
                catch { /* ignore */ }
            }

            if (!string.IsNullOrWhiteSpace(bridgeKey))
                http.DefaultRequestHeaders.Add("X-API-KEY", bridgeKey);

            // Headers de la empresa del endpoint, presentes también cuando este HttpClient
            // se usa fuera del pipeline HTTP (Task.Run, hosted service).
            try
            {
                // Each company header is added only when its value is non-empty. If an Add throws,
                // the catch skips every header after it, so a failure on X-Premium-Db also leaves
                // out the data source and company id.
                if (!string.IsNullOrEmpty(endpoint.DbName))
                    http.DefaultRequestHeaders.Add("X-Premium-Db", endpoint.DbName);
                if (!string.IsNullOrEmpty(endpoint.DataSource))
                    http.DefaultRequestHeaders.Add("X-Premium-DataSource", endpoint.DataSource);
                if (!string.IsNullOrEmpty(endpoint.EmpresaId))
                    http.DefaultRequestHeaders.Add("X-Premium-Empresa-Id", endpoint.EmpresaId);
            }
            catch (Exception)
            {
                // headers ya añadidos antes: nada que hacer.
            }
        }

        /// <summary>
        /// Handler terminal que devuelve 503 + header X-Bridge-Pool-Empty cuando el pool multi-empresa
        /// no tiene empresa activa asociada a la sesión. No enlaza a ningún HttpMessageHandler
        /// (es el final de la cadena).
        /// </summary>
        internal sealed class BridgePoolEmptyHandler : DelegatingHandler
        {
            /// <summary>
            /// This fixed body is shared by all instances, and its "code" value differs from the
            /// unhealthy-bridge body, so clients can tell the two cases apart.
            /// </summary>
            private static readonly string _empty503Body = "{\"error\":\"No hay empresa activa asignada a esta sesión. Verifica la licencia del usuario.\",\"code\":\"bridge-pool-empty\"}";
            /// <summary>
            /// Returns an already completed task with a new response on every call and never reads
            /// the cancellation token.
            /// </summary>
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                // RequestMessage is set so a caller inspecting the response can see which request
                // it answers, as with a real transport.
                var resp = new HttpResponseMessage(System.Net.HttpStatusCode.ServiceUnavailable)
                {
                    Content = new StringContent(_empty503Body, System.Text.Encoding.UTF8, "application/json"),
                    RequestMessage = request,
                    ReasonPhrase = "Bridge pool empty (fail-closed)"
                };
                try { resp.Headers.Add(BridgePoolEmptyHeader, "User+Endpoint"); } catch { }
                return Task.FromResult(resp);
            }
        }

        /// <summary>
        /// Handler terminal que devuelve 503 cuando la empresa asignada a la sesión
        /// tiene un bridge en el pool pero no está sano. El cuerpo incluye
        /// la empresa y el puerto.
        /// </summary>
        internal sealed class BridgePoolEmptyEndpointHandler : DelegatingHandler
        {
            /// <summary>
            /// The company id and port are captured at creation and echoed in every response this
            /// handler produces.
            /// </summary>
            private readonly string _empresa;
            private readonly int _port;
            public BridgePoolEmptyEndpointHandler(string empresa, int port)
            {
                _empresa = empresa;
                _port = port;
            }
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                // Values are placed into the JSON text as they are: company "E01" on port 5061
                // gives ..."code":"bridge-unhealthy","empresa":"E01","port":5061}.
                var body = $"{{\"error\":\"El servicio del bridge para esta empresa no está disponible temporalmente. Inténtalo en unos instantes.\",\"code\":\"bridge-unhealthy\",\"empresa\":\"{_empresa}\",\"port\":{_port}}}";
                var resp = new HttpResponseMessage(System.Net.HttpStatusCode.ServiceUnavailable)
                {
                    Content = new StringContent(body, System.Text.Encoding.UTF8, "application/json"),
                    RequestMessage = request,
                    ReasonPhrase = "Bridge endpoint unhealthy (fail-closed)"
                };
                try { resp.Headers.Add("X-Bridge-Pool-Empty", "User+Endpoint"); } catch { }
                return Task.FromResult(resp);
            }
        }
    }
}
