/*
 * Works out, for each request, whether the portal runs without a commercial module, and routes
 * everything else from that answer. SinComercialContab decides: it is true only when a bridge
 * registry is present and has no entries. When it is true, the active accounting database, SAT
 * query URL and own tax ID all come from the active accounting company, and calls go to the
 * default bridge. Otherwise the database is derived from the tenant's connection string and
 * checked, tax IDs are read from database views, and the commercial bridge client is used.
 * ContabDbActivaAsync records a failed check in HttpContext.Items, so ErrorContabDb only has a
 * reason after it has run in the same request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Claims;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    /// <summary>
    /// Base de los controllers HTTP de contabilidad del agente/puente fino. Resuelve la BD de
    /// contabilidad activa, el puente al que hablar y el RFC propio del tenant.
    /// </summary>
    public abstract partial class ContabilidadAgenteBase : Controller
    {
        protected readonly IConfiguration _configuration;
        protected readonly BridgeHttpClientFactory _bridgeFactory;
        protected readonly ILogger _logger;

        // La BD del tenant proviene del ICompanyContext scoped (ctor).
        private readonly ICompanyContext _companyContext;
        private const string ItemAvisoContab = "ECP_AvisoOtraContabilidad";
        /// <summary>
        /// Read from the scoped company context on every access, so it always reflects the tenant
        /// of the current request.
        /// </summary>
        protected string _connectionString => _companyContext.ConnectionString;

        protected ContabilidadAgenteBase(
            IConfiguration configuration,
            BridgeHttpClientFactory bridgeFactory,
            ILogger logger,
            ICompanyContext companyContext)
        {
            _configuration = configuration;
            _bridgeFactory = bridgeFactory;
            _logger = logger;
            _companyContext = companyContext;
        }

        /// <summary>Valida que el nombre de la BD de contabilidad sea un identificador SQL válido.</summary>
        protected static bool ContabDbNombreOk(string n) => SqlIdentPattern().IsMatch(n);

        /// <summary>¿Este portal NO es comercial? Verdadero cuando hay registro de puentes y no
        /// tiene ningún comercial registrado; falso si no hay registro o si falla la consulta.</summary>
        protected bool SinComercialContab()
        {
            try
            {
                // A registry that cannot be resolved gives null, which counts as commercial mode,
                // as does any exception in the catch below.
                var reg = HttpContext.RequestServices.GetService(typeof(BridgePoolRegistry)) as BridgePoolRegistry;
                // Example: a registry holding two commercial bridges returns false; an empty
                // registry returns true.
                return reg != null && !reg.GetAll().Any();
            }
            catch { return false; }
        }

        /// <summary>La Empresa contable ACTIVA según IContabilidadEmpresaService; null si el
        /// servicio no está registrado.</summary>
        protected async Task<EmpresaContable> EmpresaContableActualAsync()
        {
            var svc = HttpContext.RequestServices.GetService(typeof(IContabilidadEmpresaService))
                as IContabilidadEmpresaService;
            // Returns null when the service is not registered; callers treat that the same as
            // having no active company.
            return svc == null ? null : await svc.ActualAsync();
        }

        /// <summary>Detalle para 503: la razón por la que no resolvió la BD de contabilidad.
        /// Vacío si no hubo error.</summary>
        protected string ErrorContabDb() =>
            HttpContext.Items["ECP_ContabDbError"] as string ?? "";

        /// <summary>BD de contabilidad ACTIVA. Sin comercial: la de la Empresa contable (vacío si no
        /// hay o su nombre no es válido). Con comercial: la derivada por el tenant; si su verificación
        /// devuelve un error, se guarda para ErrorContabDb() y se devuelve vacío.</summary>
        protected async Task<string> ContabDbActivaAsync()
        {
            if (SinComercialContab())
            {
                var e = await EmpresaContableActualAsync();
                // A missing company and a database name that fails the identifier check both
                // collapse to an empty string, so callers cannot tell which one happened.
                return e != null && ContabDbNombreOk(e.Db) ? e.Db : "";
            }
            var contabDb = await DerivarContabDbTenantAsync();
            // Verification is skipped when derivation yields a blank name; the error stays null
            // and the blank name is returned unchanged below.
            var error = string.IsNullOrWhiteSpace(contabDb)
                ? null
                : await EmpresaEnlazadaApi.VerificarContabDbAsync(HttpContext, contabDb);
            // The reason is stored under the key ErrorContabDb reads, and the caller only sees an
            // empty string, so it must call ErrorContabDb to build the 503 detail.
            if (error != null) { HttpContext.Items["ECP_ContabDbError"] = error; return ""; }
            return contabDb;
        }

        /// <summary>Puente al que habla un controller del agente: sin comercial el puente por
        /// defecto; con comercial el del comercial.</summary>
        protected HttpClient BridgeContab() =>
            SinComercialContab() ? _bridgeFactory.CreateForDefaultBridge() : _bridgeFactory.Create();

        /// <summary>URL relativa para las consultas SAT. Con comercial se devuelve tal cual; sin
        /// comercial se le añade la BD de contabilidad de la Empresa activa (Ok=false si no hay
        /// Empresa o su BD no es válida).</summary>
        protected async Task<(bool Ok, string Url)> SatUrlAsync(string path)
        {
            // In commercial mode the path is returned untouched and Ok is always true.
            if (!SinComercialContab())
                return (true, path);
            var ce = await EmpresaContableActualAsync();
            if (ce == null || !ContabDbNombreOk(ce.Db))
                return (false, path);
            // The query separator depends on whether the path already has one: "/sat/x?p=2" with
            // Db "A" becomes "/sat/x?p=2&db=A", while "/sat/x" becomes "/sat/x?db=A".
            return (true, path + (path.Contains('?') ? "&" : "?") + "db=" + Uri.EscapeDataString(ce.Db));
        }

        /// <summary>BD de contabilidad derivada para el tenant a partir de su cadena de conexión.</summary>
        protected Task<string> DerivarContabDbTenantAsync() =>
            DerivarContabDbTenant(_connectionString, _logger);

        /// <summary>RFCs PROPIOS del tenant ACTIVO. Sin comercial, el RFC de la Empresa contable
        /// (si tiene al menos 12 caracteres); con comercial, los de las vistas de la BD. Lista vacía
        /// si falla.</summary>
        protected async Task<List<string>> RfcsPropiosTenantAsync()
        {
            // Any failure in either branch is logged and turned into an empty list, which
            // AcotarRfcSatAsync then treats as a tenant with no own tax ID.
            try
            {
                if (SinComercialContab())
                {
                    var emp = await EmpresaContableActualAsync();
                    // A null company or null tax ID becomes an empty string, which fails the
                    // length check and yields an empty list.
                    var rfc = (emp?.Rfc ?? "").Trim().ToUpperInvariant();
                    // Values shorter than 12 characters are dropped; a 12- or 13-character value
                    // is kept after being trimmed and upper-cased.
                    return rfc.Length < 12 ? new List<string>() : new List<string> { rfc };
                }
                return await EmpresaEnlazadaApi.RfcsPropiosDesdeVistasAsync(_connectionString);
            }
            catch (Exception ex) { _logger.LogError(ex, "[ContabilidadAgenteBase] RfcsPropiosTenantAsync falló"); return new List<string>(); }
        }

        /// <summary>Normaliza el RFC del querystring de /sat/* contra ESTE tenant. Vacío → el propio;
        /// propio → el pedido; ajeno o tenant sin RFC propio → null.</summary>
        protected async Task<string> AcotarRfcSatAsync(string rfcPedido)
        {
            var propios = await RfcsPropiosTenantAsync();
            // With no own tax ID every request is refused, including a blank one.
            if (propios.Count == 0) return null;
            // A blank request defaults to the first own tax ID in list order.
            if (string.IsNullOrWhiteSpace(rfcPedido)) return propios[0];
            var pedido = rfcPedido.Trim().ToUpperInvariant();
            // The request is trimmed and upper-cased before an exact match against the list, so "
            // abc" matches an entry stored as "ABC".
            if (propios.Contains(pedido)) return pedido;
            // The rejected value is logged together with the tenant's own list and the user name,
            // which falls back to "?" when there is no identity.
            _logger.LogWarning("[Auditoria /sat] RFC pedido '{RfcPedido}' fuera del tenant (propios: {Lista}); usuario '{Usuario}'.", pedido, string.Join(",", propios), User?.Identity?.Name ?? "?");
            return null;
        }

    }
}
