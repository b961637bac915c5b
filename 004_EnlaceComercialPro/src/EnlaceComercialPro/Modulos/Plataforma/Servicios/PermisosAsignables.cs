/*
 * Builds the table of grantable permission tokens and their display names, and maps database keys
 * onto those tokens. A caller takes a fresh copy from CatalogoBase and lets
 * AplicarNombresDelGestor overwrite names from module-manager rows. It can also ask TokensApagados
 * which tokens belong to switched-off settings. The comma-list helpers trim entries, drop blanks
 * and treat null as empty: Normalizar keeps first-seen order and casing (" a,,B , A" gives "a,B"),
 * Ordenada sorts without removing repeats ("b, A,a" gives "A,a,b"), and Iguales compares the
 * lowercased, deduplicated, sorted arrays from Conjunto, so "B, a,a" equals "a,b".
 */
using System.Linq;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Catálogo de los permisos que el Admin del cliente puede asignar a las claves del área
/// de trabajo (la lista desplegable), con sus nombres legibles, y utilidades para normalizar
/// y comparar listas de permisos separadas por comas.
/// </summary>
public static class PermisosAsignables
{
    /// <summary>Catálogo base del tenant — tabla Clave→Nombre de los desplegables.
    /// Instancia FRESCA por llamada: quien la recibe puede modificarla sin tocar la de los demás.</summary>
    public static Dictionary<string, string> CatalogoBase() => new()
    {
        ["ban_acceso"] = "Banners · Acceso",
        ["eventos_acceso"] = "Eventos · Acceso",
        ["etiquetas_acceso"] = "Etiquetas · Acceso",
        ["opcionesdinamicas_acceso"] = "Opciones dinámicas · Acceso",
        ["comparativo_acceso"] = "Comparativo · Acceso",
        ["comparativo_editar"] = "Comparativo · Editar",
        ["comparativo_eliminar"] = "Comparativo · Eliminar",
        ["crm_acceso"] = "Pedidos CRM · Acceso",
        ["crm_editar"] = "Pedidos CRM · Editar",
        ["rotulacion_acceso"] = "Rotulación · Acceso",
        ["historialpg_acceso"] = "Historial PG · Acceso",
        ["publicidad_acceso"] = "Publicidad · Acceso",
        ["logistica_captura"] = "Logística · Captura",
        ["logistica_escaner"] = "Logística · Escáner",
        ["catalogo_productos"] = "catalogo_productos",
        ["etiquetas_gestion"] = "etiquetas_gestion",
        ["opcionesdinamicas_config"] = "opcionesdinamicas_config",
        ["catalogo_categorias"] = "catalogo_categorias",
        ["etiquetas_articulos"] = "etiquetas_articulos",
        ["eventos_gestion"] = "Gestión de eventos",
        ["eventos_documentos"] = "Documentos de evento",
    };

    /// <summary>Token del catálogo para una clave de la BBDD: primero la tabla fija de claves con
    /// token propio; si no está, la clave sin su prefijo de área (4 caracteres) buscada en el catálogo
    /// sin distinguir mayúsculas. Devuelve null si el token no está en el catálogo.</summary>
    public static string TokenDeClave(Dictionary<string, string> catalogo, string claveDb)
    {
        // The fixed table is consulted first and ignores case. claveDb must not be null. When the
        // fixed table answers, its token is kept even if the catalogue lacks it, so prefix
        // stripping is not tried.
        string? tok = TokenPorClave.TryGetValue(claveDb, out var fijo) ? fijo : null;
        if (tok is null)
        {
            // Drops exactly the first four characters, whatever they are: "abc_crm_acceso" becomes
            // "crm_acceso". A key of four characters or fewer is searched as it is.
            string clavePermiso = claveDb.Length > 4 ? claveDb.Substring(4) : claveDb;
            // Returns the catalogue's own spelling of the key, so "CRM_ACCESO" resolves to
            // "crm_acceso".
            tok = catalogo.Keys.FirstOrDefault(k => k.Equals(clavePermiso, StringComparison.OrdinalIgnoreCase));
        }
        // Only tokens present in the catalogue come back. Fixed-table tokens such as
        // "gestionclientes" are not keys of CatalogoBase, so they resolve only when the caller's
        // catalogue has them added.
        if (tok is null || !catalogo.ContainsKey(tok)) return null;
        return tok;
    }

    /// <summary>Toma el nombre de las filas del gestor de módulos como nombre legible del permiso
    /// cuyo token resuelve su clave. Se omiten las claves de acción, los nombres vacíos, los que
    /// repiten la propia clave y los que llevan '₂'.</summary>
    public static void AplicarNombresDelGestor(Dictionary<string, string> catalogo, IEnumerable<ModuloConfigFila> modulos)
    {
        // Mutates the given catalogue in place. TokenDeClave only returns existing keys, so names
        // are replaced but the catalogue never gains entries. When several rows resolve to the
        // same token, the last one sets its name.
        foreach (var m in modulos)
        {
            string kcFila = m.Clave;
            // Las claves de acción no son checks ni reciben nombre.
            if (kcFila.EndsWith("_editar", StringComparison.OrdinalIgnoreCase)) continue;
            string? tkFila = TokenDeClave(catalogo, kcFila);
            if (tkFila is null) continue;
            string legible = m.Nombre;
            // A row with Clave "abc_crm_acceso" and Nombre "Pedidos" renames crm_acceso to
            // "Pedidos". A blank Nombre, or one equal to "abc_crm_acceso", leaves the current name
            // in place.
            if (string.IsNullOrWhiteSpace(legible) || legible == kcFila || legible.IndexOf('₂') >= 0) continue;
            catalogo[tkFila] = legible;
        }
    }

    /// <summary>Tokens del catálogo que corresponden a las claves de configuración apagadas: el del
    /// módulo gateado con esa clave o, si no hay, la clave sin su prefijo de área buscada en el catálogo.</summary>
    public static HashSet<string> TokensApagados(Dictionary<string, string> catalogo, IEnumerable<string> clavesApagadas)
    {
        // The set ignores case, so two settings that map to the same token yield it once.
        var tokens = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var k in clavesApagadas)
        {
            // A gated module whose ConfigKey matches takes priority. When none matches, or its
            // Token is null, the key loses its first four characters and is looked up among the
            // catalogue keys. TokenPorClave is not consulted here, and a gated token is returned
            // even if the catalogue lacks it.
            string? tok = ModuleCatalog.Gateados.FirstOrDefault(g => g.ConfigKey.Equals(k, StringComparison.OrdinalIgnoreCase))?.Token
                          ?? catalogo.Keys.FirstOrDefault(t => t.Equals(k.Length > 4 ? k.Substring(4) : k, StringComparison.OrdinalIgnoreCase));
            if (tok != null) tokens.Add(tok);
        }
        return tokens;
    }

    /// <summary>Si dos listas de permisos contienen los mismos permisos, sin importar orden,
    /// mayúsculas, espacios ni repetidos.</summary>
    public static bool Iguales(string a, string b)
        => Conjunto(a).SequenceEqual(Conjunto(b));

    /// <summary>
    /// Normaliza una lista de permisos para guardarla en BBDD: recorta cada clave, descarta
    /// las vacías y deduplica sin distinguir mayúsculas. Devuelve la lista separada por comas.
    /// </summary>
    public static string Normalizar(string permisos)
        => string.Join(",",
            (permisos ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Select(p => p.Trim()).Where(p => p.Length > 0).Distinct(StringComparer.OrdinalIgnoreCase));

    /// <summary>Lista recortada, sin vacías y ORDENADA alfabéticamente (case-insensitive),
    /// separada por comas.</summary>
    public static string Ordenada(string s)
        => string.Join(",", (s ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(x => x.Trim())
            .Where(x => x.Length > 0)
            .OrderBy(x => x, StringComparer.OrdinalIgnoreCase));

    /// <summary>Claves de la BBDD cuyo token en el catálogo no sale de quitarles el prefijo de área.</summary>
    private static readonly Dictionary<string, string> TokenPorClave = new(StringComparer.OrdinalIgnoreCase)
    {
        ["presupuestos_gestion"] = "gestionclientes",
        ["crm_añadir_cliente_gestion"] = "gestionclientes",
        ["logistica_gestion"] = "logistica_gestion",
        ["logistica_cola"] = "logistica_cola",
        ["config_opciones_gestion"] = "opcionesdinamicas",
        ["config_plantillas_gestion"] = "etiquetas",
        ["config_campos_gestion"] = "etiquetas",
    };

    /// <summary>Permisos de una lista en minúsculas, sin vacíos ni repetidos, ordenados.</summary>
    internal static string[] Conjunto(string s)
        => (s ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(x => x.Trim().ToLowerInvariant())
            .Where(x => x.Length > 0)
            .Distinct()
            .OrderBy(x => x)
            .ToArray();
}
