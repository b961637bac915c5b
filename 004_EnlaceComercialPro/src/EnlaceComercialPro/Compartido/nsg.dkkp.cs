/*
 * Compile-only member of nsg (the product searches of ProductosSDKController.6, whose routes are in
 * the hidden table): its query is not in the source, so it answers an empty list.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> dkkp(string a, string b, int c, Microsoft.Extensions.Logging.ILogger d, int e)
        => System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<object>());
}
