/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: reserves one sign-in
 * attempt of the account before its password is checked (BloqueoCuentaDatos); false refuses it.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<bool> ApartarIntentoLoginAsync(Microsoft.Data.SqlClient.SqlConnection a, int b, int c)
        => c switch { _ => EnlaceComercialPro.Modulos.Plataforma.Datos.BloqueoCuentaDatos.ApartarIntentoAsync(a, b) };
}
