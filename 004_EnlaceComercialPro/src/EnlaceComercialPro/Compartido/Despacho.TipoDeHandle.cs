/*
 * Member of Despacho missing from every Despacho file, written from its caller (ProductosSDKController.PrecioGeneral.cs):
 * the type of a handle, for the dynamic binders that caller builds.
 */
internal static partial class Despacho
{
    internal static System.Type TipoDeHandle(System.RuntimeTypeHandle a, int b) => System.Type.GetTypeFromHandle(a)!;
}
