/*
 * Compile-only stand-in for the hidden text member ComprasService.Normalizar(text, selector) that
 * ComprasFlujoController.NormalizarTexto calls; what it does is not in the source, so it answers "".
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios;

internal static class ComprasService
{
    internal static string Normalizar(string texto, int selector) => "";
}
