/*
 * The section names of the screen catalogue that its callers (the dashboard's section checks)
 * name and Services/Tablero.cs does not hold. Written from the callers.
 */
namespace EnlaceComercialPro.Services;

public static partial class TablerosCatalogo
{
    public const string Facturas = "Facturas";
    public const string Compras = "Compras";
    public const string Pagos = "Pagos";
    public const string Xml = "Xml";
}
