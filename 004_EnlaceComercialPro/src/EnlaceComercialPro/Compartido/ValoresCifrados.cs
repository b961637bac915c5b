/*
 * Hidden constant table ValoresCifrados (caller: ImportFitController.Restaurar.cs): its contents are not in
 * the source. Compile-only: each member answers 0.
 */
namespace EnlaceComercialPro;

internal static class ValoresCifrados
{
    internal static long Obtener(int id) => 0;
}
