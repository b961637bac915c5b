/*
 * Piece of nsg written from its callers (CuentaServicio), found in no nsg file: the current local
 * time the account rules compare lock and token expiries against (CuentaDatos stores GETDATE()).
 */
internal static partial class nsg
{
    internal static System.DateTime dhyb(int a) => a switch { _ => System.DateTime.Now };
}
