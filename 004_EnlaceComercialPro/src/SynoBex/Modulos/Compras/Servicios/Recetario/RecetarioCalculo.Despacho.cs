/*
 * Compile-only piece for the hidden-name member cvnh (called through Despacho.ReglaTexto, selector 93): no
 * yes/no rule on one string stands in RecetarioCalculo, and what cvnh checks is not in the source,
 * so it answers false.
 */
namespace SynoBex.Modulos.Compras.Servicios.Recetario
{
    public static partial class RecetarioCalculo
    {
        internal static bool cvnh(string? a) => false;
    }
}
