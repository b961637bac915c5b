/*
 * Works out, once when it is constructed, which payroll database the current request uses. It
 * first maps the selected bridge to a catalog company through the registry endpoint's RFC and
 * display name. It then tries candidates in order: the nomina_db cookie, the bridge-specific
 * cookie, that bridge company, and finally the user's first permitted company in catalog order. A
 * candidate must be in the catalog and allowed for the user; if none passes, Resolved is false and
 * Db throws.
 */
using System.Linq;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>Empresa de nómina activa para la petición en curso.</summary>
    public class NominaCompanyContext : INominaCompanyContext
    {
        private readonly string? _db;
        private readonly NominaConnection _conn;

        /// <summary>DB de nómina que corresponde a la empresa del bridge seleccionado.</summary>
        public string? DbDeLaEmpresa { get; }
        public bool? CorrespondeAEmpresa { get; private set; }
        public string? RfcEmpresa { get; private set; }
        public string? RfcNomina { get; private set; }

        public NominaCompanyContext(IHttpContextAccessor http, NominaConnection conn, INominaEmpresaCatalog catalog)
        {
            _conn = conn;
            var ctx = http.HttpContext;
            var bridgeId = ctx == null ? null : BridgeSelection.GetSelectedBridge(ctx);
            // A failure anywhere in the bridge lookup is swallowed and only leaves DbDeLaEmpresa
            // null, so selection still goes on from cookies and access rights.
            try
            {
                BridgePoolRegistry.BridgeEndpoint? endpoint = null;
                if (!string.IsNullOrWhiteSpace(bridgeId))
                {
                    var registry = ctx!.RequestServices.GetService(typeof(BridgePoolRegistry)) as BridgePoolRegistry;
                    endpoint = registry != null && registry.Contains(bridgeId) ? registry.Resolve(bridgeId) : null;
                }
                if (endpoint != null)
                {
                    DbDeLaEmpresa = NominaEmpresaMatcher.DbPara(catalog.Cached, endpoint.Rfc, endpoint.DisplayName);
                    RfcEmpresa = endpoint.Rfc;
                }
            }
            catch
            {
                DbDeLaEmpresa = null;
            }

            string? db = ctx?.Request.Cookies["nomina_db"];
            // The per-bridge cookie is read only when the general cookie is blank and a bridge is
            // selected.
            if (string.IsNullOrWhiteSpace(db) && !string.IsNullOrWhiteSpace(bridgeId))
                db = ctx?.Request.Cookies[NominaCookies.NombreParaBridge(bridgeId)];

            if (string.IsNullOrWhiteSpace(db) || !catalog.IsValid(db) || !NominaAcceso.Permitido(ctx?.User!, db))
                db = DbDeLaEmpresa;

            if (string.IsNullOrWhiteSpace(db) || !catalog.IsValid(db) || !NominaAcceso.Permitido(ctx?.User!, db))
                db = NominaAcceso.Filtrar(ctx?.User!, catalog.Cached).Select(x => x.Db).FirstOrDefault();

            // This check runs again because the last fallback yields null when the user may open
            // no company; with no cookie, no bridge and an empty claim, _db stays null.
            if (catalog.IsValid(db) && NominaAcceso.Permitido(http.HttpContext?.User!, db))
                _db = db;

            if (_db != null)
                RfcNomina = catalog.Cached.FirstOrDefault(x => string.Equals(x.Db, _db, StringComparison.OrdinalIgnoreCase))?.Rfc?.Trim();
        }

        public bool Resolved => _db != null;

        public string Db => _db ?? throw new InvalidOperationException("No hay empresa de nómina seleccionada.");

        /// <summary>
        /// Goes through Db, so it throws the same exception when no company was resolved.
        /// </summary>
        public string ConnectionString => _conn.For(Db);
    }
}
