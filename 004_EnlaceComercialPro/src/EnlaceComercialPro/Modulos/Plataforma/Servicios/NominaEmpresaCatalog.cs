/*
 * Loads the active payroll companies from the central Empresas table and keeps them in memory,
 * along with a case-insensitive set of their database names that is used to validate a requested
 * company. ListAsync queries only when the cache is empty or a refresh is requested, and then
 * replaces both fields. Cached and IsValid fill the cache synchronously on first use and swallow
 * any load failure, so callers then see an empty list and every name is rejected.
 */
using System.Linq;
using System.Collections.Generic;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>
    /// Catálogo central de empresas de nómina, de la tabla Empresas.
    /// </summary>
    public class NominaEmpresaCatalog : INominaEmpresaCatalog
    {
        private readonly NominaConnection _conn;
        /// <summary>
        /// The list and the set are always replaced as whole objects, never changed in place, and
        /// are volatile so other threads read the latest reference.
        /// </summary>
        private volatile IReadOnlyList<NominaEmpresa> _cache = new List<NominaEmpresa>();
        // Nombres de DB de nómina reales (de Empresas), para validar.
        private volatile HashSet<string> _dbs = new(StringComparer.OrdinalIgnoreCase);

        public NominaEmpresaCatalog(NominaConnection conn) => _conn = conn;

        public async Task<IReadOnlyList<NominaEmpresa>> ListAsync(bool refresh = false)
        {
            // If the query returns no active companies, the cache stays empty and every later call
            // goes back to the database.
            if (_cache.Count > 0 && !refresh) return _cache;
            using var cn = new SqlConnection(_conn.GeneralesConnectionString);
            // Nom_completo = razón social; Rfc = RFC fiscal de la empresa.
            var rows = await cn.QueryAsync<(int Id, string Db, string? Nom, int Idperi, string? Rfc)>(
                "SELECT IdEmpresa, Db_Name, ISNULL(Nom_completo, Nombre_De_Empresa), Idperi, Rfc FROM dbo.Empresas WHERE Situacion = 1 ORDER BY Id_ordena, Nombre_De_Empresa");
            var lista = rows.Select(r => new NominaEmpresa(r.Id, r.Db, r.Nom, r.Idperi) { Rfc = r.Rfc ?? "" }).ToList();
            _cache = lista;
            _dbs = new HashSet<string>(lista.Select(e => e.Db), StringComparer.OrdinalIgnoreCase);
            return lista;
        }

        /// <summary>Síncrono. Si falta caché la hidrata.</summary>
        public IReadOnlyList<NominaEmpresa> Cached
        {
            get { if (_cache.Count == 0) { try { ListAsync().GetAwaiter().GetResult(); } catch { } } return _cache; }
        }

        /// <summary>True si el nombre de DB corresponde a una empresa de nómina real (no DEV/arbitrario).</summary>
        public bool IsValid(string? db)
        {
            if (string.IsNullOrWhiteSpace(db)) return false;
            if (_cache.Count == 0) { try { ListAsync().GetAwaiter().GetResult(); } catch { } }
            return _dbs.Contains(db);
        }
    }
}
