/*
 * Member of Despacho missing from every Despacho file, written from its caller (ProductosSDKController.PrecioGeneral.cs):
 * the argument info of a dynamic binder.
 */
internal static partial class Despacho
{
    internal static Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags a, string? b, int c)
        => Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo.Create(a, b);
}
