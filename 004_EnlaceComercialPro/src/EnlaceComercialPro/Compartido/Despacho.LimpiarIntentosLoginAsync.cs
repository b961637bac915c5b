/*
 * Piece of Despacho written from its callers (CuentaServicio), found in no Despacho file: clears the failed
 * attempts of an account once its password is proved (BloqueoCuentaDatos).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task LimpiarIntentosLoginAsync(Microsoft.Data.SqlClient.SqlConnection a, int b, int c)
        => c switch { _ => EnlaceComercialPro.Modulos.Plataforma.Datos.BloqueoCuentaDatos.LimpiarAsync(a, b) };
}
