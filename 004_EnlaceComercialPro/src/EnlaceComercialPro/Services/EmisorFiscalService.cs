/*
 * Resolves the issuing company's fiscal data for accounting documents. ObtenerAsync takes the
 * session's connection string and returns a cached copy if one is still fresh; otherwise it
 * queries the first owned business entity and builds an EmisorFiscal from it, normalising the
 * address and contact fields with the private helpers. Results sit in a static dictionary keyed by
 * a SHA-256 hash of the connection string, so all instances share them for fifteen minutes. When
 * the query yields nothing usable or fails, configuration values are returned instead and are not
 * cached. A missing connection string is the only case that throws.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Contabilidad;

namespace EnlaceComercialPro.Services
{
    public class EmisorFiscalService : IEmisorFiscalService
    {
        private readonly IConnectionStringAccessor _cs;
        private readonly IConfiguration _config;
        private readonly ILogger<EmisorFiscalService> _logger;

        // Columnas usadas:
        //   - orgBusinessEntity: BusinessEntityID, OfficialName, CompanyTypeName, IsOwned.
        //   - orgBusinessEntityMainInfo: OfficialNumber (RFC), AddressFiscalStreet, AddressFiscalExtNumber,
        //                                AddressFiscalZipCode, ...
        private const string SqlEmisor = @"
            SELECT TOP 1
                be.OfficialName AS Nombre,
                ISNULL(info.OfficialNumber, '') AS Rfc,
                ISNULL(be.CompanyTypeName, '') AS Regimen,
                ISNULL(info.AddressFiscalStreet, '') AS Calle,
                ISNULL(info.AddressFiscalExtNumber, '') AS NoExt,
                ISNULL(info.AddressFiscalIntNumber, '') AS NoInt,
                ISNULL(info.AddressFiscalZipCode, '') AS CP,
                ISNULL(info.AddressFiscalMunicipality, '') AS Municipio,
                ISNULL(info.AddressFiscalStateProvince, '') AS Estado,
                ISNULL(info.BusinessEntityPhone, '') AS Tel,
                ISNULL(info.BusinessEntityEmail, '') AS Email
            FROM orgBusinessEntity be WITH(NOLOCK)
            LEFT JOIN orgBusinessEntityMainInfo info WITH(NOLOCK) ON info.BusinessEntityID = be.BusinessEntityID
            WHERE be.IsOwned = 1
            ORDER BY be.BusinessEntityID";

        public EmisorFiscalService(
            IConnectionStringAccessor cs,
            IConfiguration config,
            ILogger<EmisorFiscalService> logger)
        {
            _cs = cs;
            _config = config;
            _logger = logger;
        }

        public async Task<EmisorFiscal> ObtenerAsync()
        {
            string connString = "";
            // Any exception from the accessor is logged and treated like an empty connection
            // string, so it ends in the exception below rather than propagating.
            try { connString = _cs.GetConexionZALSAZO() ?? ""; }
            catch (Exception ex) { _logger.LogError(ex, "EmisorFiscalService: sesion sin conexion a ZALSAZO."); }
            if (string.IsNullOrEmpty(connString))
                throw new EmisorFiscalNoDisponibleException(
                    "Falta configurar el emisor fiscal de la empresa");

            // cachea por conexion.
            string clave = Convert.ToHexString(System.Security.Cryptography.SHA256
                .HashData(System.Text.Encoding.UTF8.GetBytes(connString)));
            // An expired entry is not removed here; it stays until a successful read overwrites
            // it, and lookups meanwhile fall through to the database.
            if (_cache.TryGetValue(clave, out var hit) && hit.Exp > DateTime.UtcNow) return hit.Emisor;

            try
            {
                using var con = new SqlConnection(connString);
                // QueryFirstOrDefaultAsync gives null when no row matches, and the ORDER BY makes
                // the lowest BusinessEntityID win when several entities are marked as owned.
                var row = await con.QueryFirstOrDefaultAsync<dynamic>(SqlEmisor);
                // OfficialName is the only column not wrapped in ISNULL, so a null or empty name
                // counts as no data and leads to the fallback.
                if (row != null && !string.IsNullOrEmpty((string)row.Nombre))
                {
                    // Telefono and Email both go through SoloPrimerNumero, so only the first
                    // comma- or semicolon-separated entry of each is kept.
                    var e = new EmisorFiscal
                    {
                        Nombre = ((string)row.Nombre ?? "").Trim(),
                        Rfc = ((string)row.Rfc ?? "").Trim(),
                        RegimenFiscal = ((string)row.Regimen ?? "").Trim(),
                        Domicilio = ArmarDomicilio((string)row.Calle, (string)row.NoExt, (string)row.NoInt,
                                                   (string)row.Municipio, (string)row.Estado, (string)row.CP),
                        Telefono = SoloPrimerNumero((string)row.Tel),
                        Email = SoloPrimerNumero((string)row.Email),
                    };
                    // The legal representative always comes from configuration, even when
                    // everything else is read from the database.
                    e.Representante = _config["Contabilidad:RepresentanteLegal"] ?? "";
                    _cache[clave] = (DateTime.UtcNow.Add(TTL), e);
                    return e;
                }
                _logger.LogWarning("EmisorFiscalService: sin orgBusinessEntity marcado como IsOwned.");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "EmisorFiscalService: fallo al leer emisor desde ZALSAZO.");
            }

            // Reached when there is no row, the name is empty, or the connection or query throws;
            // since nothing is cached on this path, the next call queries again.
            return FallbackConfiguracion();
        }

        /// <summary>
        /// Each key falls back to an "Empresa:" key where one is given and finally to an empty
        /// string, so no property is ever null.
        /// </summary>
        private EmisorFiscal FallbackConfiguracion() => new EmisorFiscal
        {
            Nombre = _config["Contabilidad:RazonSocial"] ?? "",
            Rfc = _config["Contabilidad:Rfc"] ?? _config["Empresa:Rfc"] ?? "",
            RegimenFiscal = _config["Contabilidad:RegimenFiscal"] ?? "",
            Domicilio = _config["Contabilidad:DomicilioFiscal"] ?? "",
            Telefono = _config["Contabilidad:Telefono"] ?? _config["Empresa:Telefono"] ?? "",
            Email = _config["Contabilidad:EmailFiscal"] ?? _config["Empresa:Email"] ?? "",
            Representante = _config["Contabilidad:RepresentanteLegal"] ?? "",
        };

        /// <summary>
        /// Una sola linea: primer token antes de coma o punto y coma, recortado.
        /// </summary>
        private static string SoloPrimerNumero(string s)
        {
            if (string.IsNullOrWhiteSpace(s)) return "";
            s = s.Trim();
            int corte = s.IndexOfAny(new[] { ',', ';' });
            // Example: "  555 1234; 555 9876 " is trimmed, the semicolon is found at index 8,
            // giving "555 1234". A separator at index 0 is not treated as a cut, so the whole
            // trimmed text is returned.
            if (corte > 0) return s.Substring(0, corte).Trim();
            return s;
        }

        private static string ArmarDomicilio(string calle, string noExt, string noInt, string mun, string edo, string cp)
        {
            // Example: calle "Reforma", noExt "10", noInt "3", mun "Centro", edo "CDMX", cp
            // "06000" gives "Reforma-10 Int. 3, Centro, CDMX, CP 06000"; the Where drops blank
            // municipality, state or postal-code parts so no empty segments appear between commas.
            string a = ((calle ?? "").Trim() + "-" + (noExt ?? "").Trim()).Trim();
            if ((noInt ?? "").Trim().Length > 0) a += " Int. " + (noInt ?? "").Trim();
            return string.Join(", ", new[]
            {
                a,
                (mun ?? "").Trim(),
                (edo ?? "").Trim(),
                (cp ?? "").Trim().Length > 0 ? ("CP " + (cp ?? "").Trim()) : ""
            }.Where(p => p != ""));
        }

        // ConcurrentDictionary por seguridad multihilo. Valor = (expiracion UTC, emisor).
        private static readonly ConcurrentDictionary<string, (DateTime Exp, EmisorFiscal Emisor)> _cache
            = new ConcurrentDictionary<string, (DateTime, EmisorFiscal)>();
        /// <summary>
        /// Fresh reads are reused for fifteen minutes per connection, so database changes to the
        /// issuer can take that long to show.
        /// </summary>
        private static readonly TimeSpan TTL = TimeSpan.FromMinutes(15);

        /// <summary>
        /// Maps null to an empty string and trims surrounding whitespace.
        /// </summary>
        internal static string Limpiar(string x) => (x ?? "").Trim();
    }
}
