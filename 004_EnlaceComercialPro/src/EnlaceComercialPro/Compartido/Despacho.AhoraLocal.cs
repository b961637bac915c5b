/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: the current local
 * time the account rules compare lock and token expiries against (CuentaDatos stores GETDATE()).
 */
internal static partial class Despacho
{
    internal static System.DateTime AhoraLocal(int a) => a switch { _ => System.DateTime.Now };
}
