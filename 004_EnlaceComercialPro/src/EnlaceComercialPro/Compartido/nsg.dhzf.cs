/*
 * Member of nsg missing from every nsg file, written from its caller (ProductosSDKController.6):
 * the argument info of a dynamic binder.
 */
internal static partial class nsg
{
    internal static Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo dhzf(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags a, string? b, int c)
        => Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo.Create(a, b);
}
