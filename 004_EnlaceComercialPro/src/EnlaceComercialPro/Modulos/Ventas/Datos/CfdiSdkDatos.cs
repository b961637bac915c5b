/*
 * Compile-only stand-in for the issuer-configuration statement (CfdiSdkDatos.ConfigEmisorSql, read
 * by VentasSdkDatos.EmisorAsync). Its contents are not in the source: it answers "", so the issuer
 * row of the sales documents is not read here.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Datos;

internal static class CfdiSdkDatos
{
    internal static string ConfigEmisorSql => "";
}
