/*
 * Member of nsg missing from every nsg file, written from its caller (ProductosSDKController.6):
 * the type of a handle, for the dynamic binders that caller builds.
 */
internal static partial class nsg
{
    internal static System.Type dhze(System.RuntimeTypeHandle a, int b) => System.Type.GetTypeFromHandle(a)!;
}
