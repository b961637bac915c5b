/*
 * Compile-only member of Despacho (the product searches of ProductosSDKController.PrecioGeneral.cs, whose routes are in
 * the hidden table): its query is not in the source, so it answers an empty list.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> BuscarProductosSdkAsync(string a, string b, int c, Microsoft.Extensions.Logging.ILogger d, int e)
        => System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<object>());
}
