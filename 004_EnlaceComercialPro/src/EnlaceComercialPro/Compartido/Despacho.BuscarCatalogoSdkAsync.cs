/*
 * Compile-only member of Despacho (the catalogue search of ProductosSDKController.PrecioGeneral.cs, whose route is in
 * the hidden table): its query is not in the source, so it answers an empty list.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> BuscarCatalogoSdkAsync(string a, string b, string c, long? d, int e)
        => System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<object>());
}
