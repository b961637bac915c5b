/*
 * SQL expression of a supplier's RFC as shown, over the aliases m (metadata) and b (business
 * entity) of the supplier queries. Written from its callers: the same source ProveedoresSdkDatos.ReNorm
 * normalizes, without the trimming and upper-casing.
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class RfcSdk
{
    public const string FuenteDisplay = "ISNULL(NULLIF(m.OfficialNumber,''), b.BusinessEntityKey)";
}
