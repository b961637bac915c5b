/*
 * Holds a fixed catalogue of screens and answers access questions about a ClaimsPrincipal.
 * Disponibles filters the catalogue through Puede, which combines the role tests EsAdmin and
 * EsClienteExterno with the user's token claims. Buscar and RequiereComercial look screens up by
 * key, and PuedeSeccion grants sections by role. All state is static and is only read after type
 * initialization, so the methods can be called in any order.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Interno defaults to true, and only entries built with false stay open to external clients; a
    /// screen is granted when any one of its Tokens matches.
    /// </summary>
    public sealed record Tablero(string Clave, string Nombre, string Icono, string Ruta,
                                 string[] Tokens, bool Interno = true);

    public static partial class TablerosCatalogo
    {
        public const string Financiero = "Financiero";

        /// <summary>
        /// Disponibles keeps this order, so it is the order in which screens are listed; the entry
        /// with five tokens opens for a holder of any one of them.
        /// </summary>
        public static readonly IReadOnlyList<Tablero> Todos = new List<Tablero>
        {
            new(As.qax(10454), As.qax(9045),  As.qax(790), As.qax(10455), new[] { As.qax(10456) }),
            new(As.qax(5540), As.qax(5437), As.qax(5438), As.qax(5439), new[] { As.qax(5523) }),
            new(As.qax(5443),  As.qax(5441), As.qax(2408), As.qax(5442), new[] { As.qax(5524) }),
            new(As.qax(5505),  As.qax(4211), As.qax(2416), As.qax(5512), new[] { As.qax(5542) }),
            new(As.qax(1239),  As.qax(10457), As.qax(10458), As.qax(10459), new[] { As.qax(5810) }),
            new(As.qax(1030),  As.qax(1030), As.qax(9355), As.qax(10460), new[] { As.qax(5131) }),
            new(As.qax(4941),  As.qax(8790), As.qax(10461), As.qax(5299), new[] { As.qax(5297) }, false),
            new(As.qax(4176),  As.qax(9711), As.qax(2428), As.qax(5378), new[] { As.qax(5377) }),
            new(As.qax(1062),  As.qax(10462), As.qax(2432), As.qax(10463), new[] { As.qax(1062) }),
            new(As.qax(4239),  As.qax(8791), As.qax(3967), As.qax(5390), new[] { As.qax(4239) }, false),
            new(As.qax(5131),  As.qax(9268), As.qax(2800), As.qax(10464), new[] { As.qax(5131) }),
            new(As.qax(10465), As.qax(4191), As.qax(2434), As.qax(5477), new[] { As.qax(1523), As.qax(4193), As.qax(4194), As.qax(1780), As.qax(1781) }),
            new(As.qax(10466), As.qax(5164), As.qax(10467), As.qax(10468), new[] { As.qax(5156) }),
        };

        /// <summary>
        /// Keys are compared ignoring case, but RequiereComercial does not trim, so a key with
        /// surrounding spaces misses here even though Buscar would find it.
        /// </summary>
        private static readonly HashSet<string> ClavesComerciales = new(StringComparer.OrdinalIgnoreCase)
        {
            As.qax(10454),
            As.qax(1239),
            As.qax(4941),
            As.qax(4176),
            As.qax(1062),
            As.qax(4239),
            As.qax(5131),
        };

        public static readonly string[] Secciones = { As.qax(4307), As.qax(4308), As.qax(4176), As.qax(2429) };

        /// <summary>
        /// Returns the first entry whose key equals the trimmed input ignoring case, or null for
        /// null, blank or unknown keys.
        /// </summary>
        public static Tablero? Buscar(string clave)
        {
            if (string.IsNullOrWhiteSpace(clave))
                return null;
            return Todos.FirstOrDefault(t => t.Clave.Equals(clave.Trim(), StringComparison.OrdinalIgnoreCase));
        }

        public static bool EsAdmin(ClaimsPrincipal? u)
        {
            // Only the first claim of this type is read; with no user or no claim the empty string
            // matches no name, so the result is false.
            var r = u?.FindFirst(As.qax(897))?.Value ?? "";
            return r.Equals(As.qax(9934), StringComparison.OrdinalIgnoreCase)
                || r.Equals(As.qax(9936), StringComparison.OrdinalIgnoreCase)
                || r.Equals(As.qax(9935), StringComparison.OrdinalIgnoreCase);
        }

        public static bool EsClienteExterno(ClaimsPrincipal? u)
        {
            var r = u?.FindFirst(As.qax(897))?.Value ?? "";
            return r.Equals(As.qax(8298), StringComparison.OrdinalIgnoreCase)
                || r.Equals(As.qax(4176), StringComparison.OrdinalIgnoreCase)
                || r.Equals(As.qax(9824), StringComparison.OrdinalIgnoreCase)
                || r.Equals(As.qax(9243), StringComparison.OrdinalIgnoreCase);
        }

        public static bool Puede(ClaimsPrincipal? u, Tablero t)
        {
            // The external-client test runs before the admin test, so an internal screen is
            // refused whenever the role counts as external.
            if (t.Interno && EsClienteExterno(u))
                return false;
            if (EsAdmin(u))
                return true;
            // Tokens use the list's default equality, so unlike keys and roles they must match
            // case exactly; a non-admin never gets a screen whose token array is empty.
            var toks = u?.FindAll(As.qax(7204)).Select(c => c.Value).ToList() ?? new List<string>();
            return t.Tokens.Any(x => toks.Contains(x));
        }

        public static bool RequiereComercial(string clave)
            => !string.IsNullOrWhiteSpace(clave) && ClavesComerciales.Contains(clave);

        public static bool PuedeSeccion(ClaimsPrincipal? u, string seccion)
        {
            if (EsAdmin(u))
                return true;
            // The role checked is the As.qax(3217) prefix joined to the section name, so for a
            // section S the user needs the role prefix+S.
            return u!.IsInRole(As.qax(3217) + seccion);
        }

        public static List<Tablero> Disponibles(ClaimsPrincipal? u)
            => Todos.Where(t => Puede(u, t)).ToList();
    }
}
