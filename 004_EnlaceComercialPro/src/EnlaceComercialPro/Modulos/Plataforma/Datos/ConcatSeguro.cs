/*
 * Compile-only stand-in for ConcatSeguro, the helper PestanasFijasDatos builds its table name and
 * statements with out of TextosCifrados entries. How it transforms and joins those hidden texts is
 * not in the source: both members answer "", so the pinned-tab statements do not run.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

internal static class ConcatSeguro
{
    internal static string Transformar(string texto, int clave) => "";

    internal static string Unir(string inicio, string tabla, string fin, int modo) => "";
}
