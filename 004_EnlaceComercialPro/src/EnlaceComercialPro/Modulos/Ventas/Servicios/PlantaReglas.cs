/*
 * Normalizes a plant name to the canonical form used to store it, rejecting names that end up
 * empty or too long.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Reglas puras del alta de plantas (sin BD) – la normalización vive aquí para que
/// se pruebe con xUnit y para que exista EN UN solo sitio: el catálogo de lugares
/// (/Plantas) y el alta exprés del modal de Pedidos comparten este criterio.
/// </summary>
public static class PlantaReglas
{
    public const int LargoMaximo = 100; // dbo.Planta.Nombre es nvarchar(100)

    /// <summary>
    /// Forma canónica de guardar una planta: recorta espacios y la normaliza a
    /// MAYÚSCULAS. Devuelve null si queda vacía o excede el largo de la columna –
    /// el llamador decide el mensaje. Criterio por nombre canónico (no fuzzy),
    /// como los clientes.
    /// </summary>
    public static string? NormalizarNombre(string? nombre)
    {
        var n = (nombre ?? "").Trim();
        // The length limit is checked after trimming and before upper-casing. For example, "
        // planta norte " becomes "PLANTA NORTE", while a blank name or one over 100 characters
        // yields null.
        if (n.Length == 0 || n.Length > LargoMaximo) return null;
        return n.ToUpperInvariant();
    }
}
