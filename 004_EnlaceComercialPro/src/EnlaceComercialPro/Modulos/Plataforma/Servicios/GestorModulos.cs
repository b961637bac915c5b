/*
 * Classifies menu option keys for permission management using only static, read-only data, so no
 * call order or shared mutable state is involved. The case-insensitive dictionary maps each option
 * key to a family key. FamiliaDe reads that dictionary and falls back to "Configuración" for
 * unknown or null keys. EsEncabezado checks a key against the Encabezado values in Familias.
 * BloqueadoEnPrueba is independent of the catalogue: it matches a key against a caller-supplied
 * list of blocked prefixes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Resultado de guardar los permisos de un perfil.
/// <see cref="RequiereConfirmacion"/> indica que hay usuarios con el perfil y
/// se deben re-enviar los permisos con PropagarAUsuarios = true.
/// </summary>
public sealed record ResultadoPerfil(bool Ok, string Mensaje, bool RequiereConfirmacion = false, string Permisos = "", string ModuloInicio = "", int UsuariosActualizados = 0);

/// <summary>
/// Catálogo fuente de la gestión de permisos (RBAC): claves del menú, familias
/// para los checkboxes y módulos bloqueados en prueba.
/// </summary>
public static class GestorModulosCatalogo
{
    /// <summary>Una familia = un módulo principal del menú plano (una tarjeta).</summary>
    public sealed record Familia(string Clave, string Titulo, string Icono, string? Encabezado);

    /// <summary>
    /// Each Clave here must equal the family values used in the dictionary below, and
    /// "Configuración" must match the fallback literal in FamiliaDe. A null Encabezado never equals
    /// a non-null key, so EsEncabezado is always false for those families. Each header is also an
    /// option key mapped to its own family. For example, "COMPRAS.STARTHOME_ADMIN" is the Tableros
    /// header and is mapped to Tableros.
    /// </summary>
    public static readonly IReadOnlyList<Familia> Familias = new Familia[]
    {
        new Familia("Compras", "Compras", "bi bi-cart", "PROVEEDORES"),
        new Familia("Ventas", "Ventas", "bi bi-cash-coin", "CLIENTES"),
        new Familia("Inventario", "Inventario", "bi bi-boxes", "PRODUCTOS"),
        new Familia("Finanzas", "Finanzas", "bi bi-bank", "BANCOS"),
        new Familia("Reportes", "Reportes", "bi bi-bar-chart-line", "REPORTES"),
        new Familia("Planta", "Planta", "bi bi-gear-wide-connected", "PRODUCCION"),
        new Familia("Correo", "Correo", "bi bi-envelope", "CORREO"),
        new Familia("Control", "Control", "bi bi-shield-check", "AUDITORIA"),

        // Submenús anidados: sin encabezado propio.
        new Familia("Operatividad", "Operatividad", "bi bi-activity", null),
        new Familia("ContratosSmart", "Contratos Smart", "bi bi-file-earmark-text", null),
        new Familia("Calendar", "Google Calendar", "bi bi-calendar-heart", null),

        new Familia("Tableros", "Tableros", "bi bi-speedometer2", "COMPRAS.STARTHOME_ADMIN"),

        // "Configuración" no tiene encabezado.
        new Familia("Configuración", "Configuración", "bi bi-gear", null),
    };

    /// <summary>Opción del menú → familia.</summary>
    private static readonly Dictionary<string, string> familiaPorClave = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
    {
        // Configuración
        [".ALL"] = "Configuración",

        // Compras
        ["PROVEEDORES"] = "Compras",
        [".INICIO"] = "Compras",
        ["COMPRAS.LISTA"] = "Compras",
        ["COMPRAS.ORDEN_CREAR"] = "Compras",
        ["COMPRAS.ORDEN_EDITAR"] = "Compras",
        ["COMPRAS.SYNC"] = "Compras",
        ["COMPRAS.CERRAR"] = "Compras",
        ["COMPRAS.RECEPCION"] = "Compras",
        ["COMPRAS.RECEPCION_DIRECTA"] = "Compras",
        ["COMPRAS.DEVOLUCIONES"] = "Compras",
        ["COMPRAS.DEV_APROBAR"] = "Compras",
        ["COMPRAS.FACTURA_P"] = "Compras",
        ["INVENTARIOS.ALM"] = "Compras",
        ["COMPRAS.BANDEJA"] = "Compras",
        ["COMPRAS.CONT_PROVEEDORES"] = "Compras",

        // Inventario
        ["PRODUCTOS"] = "Inventario",
        ["INVENTARIOS.ENTRADAS_MENU"] = "Inventario",
        ["INVENTARIOS.SALIDAS_MENU"] = "Inventario",
        ["INVENTARIOS.EXISTENCIAS"] = "Inventario",
        ["INVENTARIOS.PRECIOS_CRUD"] = "Inventario",
        ["INVENTARIOS.TRASPASOS"] = "Inventario",
        ["INVENTARIOS.MERMAS"] = "Inventario",

        // Ventas
        ["CLIENTES"] = "Ventas",
        ["VENTAS.LISTA"] = "Ventas",
        ["VENTAS.CREAR"] = "Ventas",
        ["VENTAS.EDITAR"] = "Ventas",
        ["VENTAS.APROBAR"] = "Ventas",
        ["VENTAS.COTIZACIONES"] = "Ventas",

        // Finanzas
        ["BANCOS"] = "Finanzas",
        ["BANCOS.DASHBOARD"] = "Finanzas",
        ["BANCOS.CONCILIACION"] = "Finanzas",
        ["FINANZAS.PAGOS"] = "Finanzas",

        // Reportes
        ["REPORTES"] = "Reportes",
        ["VENTAS.REPORTES"] = "Reportes",
        ["COMPRAS.REPORTES"] = "Reportes",
        ["INVENTARIOS.REPORTES"] = "Reportes",

        // Planta
        ["PRODUCCION"] = "Planta",
        ["PRODUCCION.LISTA"] = "Planta",
        ["PRODUCCION.NOTAS"] = "Planta",
        ["PRODUCCION.CONT_CTV_VER"] = "Planta",

        // Correo
        ["CORREO"] = "Correo",
        ["CORREO.PLANTILLAS"] = "Correo",

        // Google Calendar
        ["GCAL.VER_PENDIENTE"] = "Calendar",

        // Control
        ["INVENTARIOS.CARGA_MASIVA"] = "Control",
        ["VENTAS.CARGA_MASIVA"] = "Control",
        ["AUDITORIA"] = "Control",
        ["VENTAS.ELIMINAR_MASIVO"] = "Control",

        // Operatividad
        ["VENTAS.COBRANZA"] = "Operatividad",

        // Contratos Smart
        ["PRODUCCION.CONT_SMART_VER"] = "ContratosSmart",

        // Tableros
        ["COMPRAS.STARTHOME_ADMIN"] = "Tableros",
        ["COMPRAS.STARTHOME_COMPRAS"] = "Tableros",
        ["VENTAS.STARTHOME_VENTAS"] = "Tableros",
        ["DASHBOARD.PRODUCCION"] = "Tableros",
        ["INVENTARIOS.DASHBOARD"] = "Tableros",
        ["COMPRAS.PORTAL_PROV_VER"] = "Tableros",
        ["INVENTARIOS.TRAZA_RESUMEN"] = "Tableros",
        ["VENTAS.PORTAL_CLI_VER"] = "Tableros",
        ["INVENTARIOS.AUDITORIA"] = "Tableros",
    };

    /// <summary>Claves del menú sin gate de Modulo.</summary>
    public static readonly IReadOnlySet<string> SoloMenu = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        ".ALL",
        "COMPRAS.STARTHOME_COMPRAS",
        "VENTAS.STARTHOME_VENTAS",
        "DASHBOARD.PRODUCCION",
        "INVENTARIOS.DASHBOARD",
        "COMPRAS.PORTAL_PROV_VER",
        "VENTAS.PORTAL_CLI_VER",
        "COMPRAS.STARTHOME_ADMIN",
        ".INICIO",
        "BANCOS.DASHBOARD",
    };

    /// <summary>Módulos invisibles en pruebas.</summary>
    public static bool BloqueadoEnPrueba(string? clave, IEnumerable<string>? bloqueados)
    {
        // A missing or blank key, or a null list, means not blocked. An empty list also yields
        // false, because Any finds nothing.
        if (string.IsNullOrWhiteSpace(clave) || bloqueados is null) return false;

        // Both sides are trimmed and upper-cased with the invariant culture, so the ordinal
        // comparisons below ignore case and surrounding spaces. For example, " compras.lista "
        // becomes "COMPRAS.LISTA".
        var m = clave.Trim().ToUpperInvariant();
        // Blank entries are skipped, and every entry is re-normalized on each call. An entry
        // blocks the exact key, or any key that continues it with '.' or '?'. With the entry
        // "compras", "COMPRAS.LISTA" and "COMPRAS?x=1" are blocked, and so is "COMPRAS" itself.
        // "COMPRASX" is not blocked, because it does not extend the entry with either separator.
        return bloqueados.Where(k => !string.IsNullOrWhiteSpace(k))
            .Select(k => k.Trim().ToUpperInvariant())
            .Any(k => m.StartsWith(k + ".", StringComparison.Ordinal)
                   || m.StartsWith(k + "?", StringComparison.Ordinal)
                   || m == k);
    }

    /// <summary>Opciones conocidas, en el orden del catálogo.</summary>
    public static IEnumerable<string> Claves => familiaPorClave.Keys;

    /// <summary>
    /// Familia de una opción. Fallback "Configuración": una opción sin familia
    /// conocida no queda huérfana, queda bajo Configuración.
    /// </summary>
    public static string FamiliaDe(string? clave)
        => (clave is not null && familiaPorClave.TryGetValue(clave.Trim(), out var f)) ? f : "Configuración";

    /// <summary>
    /// Indica si la clave es el encabezado de sección de alguna familia.
    /// </summary>
    public static bool EsEncabezado(string? clave)
        => clave is not null && Familias.Any(f => string.Equals(
            f.Encabezado, clave.Trim(), StringComparison.OrdinalIgnoreCase));
}
