/*
 * Hidden string table TextosCifrados (callers: ImportFitController.11, Plataforma's data classes):
 * its contents are not in the source. Compile-only: each member answers "".
 */
namespace EnlaceComercialPro;

internal static class TextosCifrados
{
    internal static string Obtener(int id) => "";
}
