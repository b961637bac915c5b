/*
 * Rows of the recipe importer's Preparaciones sheet: a menu, a menu-recipe link and the key of a
 * link. A link has an Id only when it names both its menu and its recipe.
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public sealed record ImpMenu(string? IdMenu, string? IdReceta, int? Platos, int? Porciones, int? Menu, string? Planta);

public sealed record ImpMenuRecetaLink(string? IdMenu, string? IdReceta, int? OrdenServicio)
{
    public string? Planta { get; init; }
    public string? Id => IdMenu != null && IdReceta != null ? IdMenu + "|" + IdReceta : null;
}

public readonly record struct ClavePar(string? IdMenu, string? IdReceta);
