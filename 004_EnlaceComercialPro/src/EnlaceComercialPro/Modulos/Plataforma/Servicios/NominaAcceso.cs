/*
 * Decides which payroll companies a signed-in user may open, from administrator roles or from a
 * claim that holds a semicolon-separated list of database names.
 */
using System.Linq;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public static class NominaAcceso
    {
        public const string Claim = "EmpresasNominaPermitidas";

        /// <summary>Administrador = ve todas las empresas.</summary>
        public static bool EsAdmin(ClaimsPrincipal u) =>
            u?.IsInRole("Administrador") == true || u?.IsInRole("Administrator") == true || u?.IsInRole("admin") == true;

        /// <summary>¿Puede ver esta empresa (por identificador)? El claim lista identificadores de LIVE.</summary>
        public static bool Permitido(ClaimsPrincipal u, string? db)
        {
            // A blank name, a null user or an unauthenticated user is always refused, before any
            // role is checked.
            if (string.IsNullOrWhiteSpace(db) || u?.Identity?.IsAuthenticated != true) return false;
            // Empresa inactiva: bloqueada para TODOS (incluido admin).
            if (EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia?.EsInactiva("nomina", db) == true) return false;
            if (EsAdmin(u)) return true;
            var lista = u.FindFirst(Claim)?.Value ?? "";
            // Entries are trimmed and compared ignoring case, and empty entries are dropped, so "A
            // ; b;" grants A and B.
            foreach (var x in lista.Split(';', System.StringSplitOptions.RemoveEmptyEntries))
                if (string.Equals(x.Trim(), db, System.StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }

        /// <summary>
        /// Keeps the input order, so the first result is the first permitted company in the order
        /// given.
        /// </summary>
        public static List<NominaEmpresa> Filtrar(ClaimsPrincipal u, System.Collections.Generic.IEnumerable<NominaEmpresa> empresas)
            => empresas.Where(e => Permitido(u, e.Db)).ToList();
    }
}
