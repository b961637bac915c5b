/*
 * Compile-only stand-in for the hidden string table CA.j.o(int) that ComprasFlujoController's
 * pieces read for log and error texts; its contents are not in the source, so it answers "".
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class CA
{
    internal static class j
    {
        internal static string o(int id) => "";
    }
}
