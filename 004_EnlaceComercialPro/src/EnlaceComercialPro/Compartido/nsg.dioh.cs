/*
 * Piece of nsg written from its callers (CuentaServicio), found in no nsg file: clears the failed
 * attempts of an account once its password is proved (BloqueoCuentaDatos).
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task dioh(Microsoft.Data.SqlClient.SqlConnection a, int b, int c)
        => c switch { _ => EnlaceComercialPro.Modulos.Plataforma.Datos.BloqueoCuentaDatos.LimpiarAsync(a, b) };
}
