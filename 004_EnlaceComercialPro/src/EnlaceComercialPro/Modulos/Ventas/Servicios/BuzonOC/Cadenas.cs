/*
 * Compile-only stand-in for Cadenas.Obtener, the hidden string table BuzonOCService.MoverCarpeta reads its
 * lock name and messages from, beside its caller. Its contents are not in the
 * source: every id answers "".
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

internal static class Cadenas
{
    internal static string Obtener(int id) => "";
}
