/*
 * The plant-name rule the callers write as an extension: PlantaReglas.NormalizarNombre.
 */
using EnlaceComercialPro.Modulos.Ventas.Servicios;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class PlantaNombre
{
    public static string? Normalizar(this string? nombre) => PlantaReglas.NormalizarNombre(nombre);
}
