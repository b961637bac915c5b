/*
 * Compile-only member of Despacho (a product's catalogue prices in ProductosSDKController.PrecioGeneral.cs, whose route
 * is in the hidden table): its query is not in the source, so it answers null (no rows).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>?> PreciosCatalogoProductoAsync(string a, long b, int c)
        => System.Threading.Tasks.Task.FromResult<System.Collections.Generic.List<object>?>(null);
}
