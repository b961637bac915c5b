/*
 * Member of Despacho missing from every Despacho file, written from its caller (ProductosSDKController.PrecioGeneral.cs):
 * the binder that reads a member of a dynamic value.
 */
internal static partial class Despacho
{
    internal static System.Runtime.CompilerServices.CallSiteBinder BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags a, string b, System.Type c, System.Collections.Generic.IEnumerable<Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo> d, int e)
        => Microsoft.CSharp.RuntimeBinder.Binder.GetMember(a, b, c, d);
}
