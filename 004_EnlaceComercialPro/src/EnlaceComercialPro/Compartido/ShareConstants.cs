/*
 * Shared option and marker values (callers: Inventarios ReglasCatalogoProductos). The empty option
 * of the product form's selects is "0" (Productos view: <option value="0">Sin Familia</option>); the
 * bridge answers a failure with an "error" member, the marker the older product list looks for.
 * Written from its callers.
 */
namespace EnlaceComercialPro.Shared;

public static class ShareConstants
{
    public static class Common
    {
        public const string OPCION_SIN_FAMILIA = "0";
        public const string OPCION_CATALOGO_VACIA = "0";
        public const string ERROR_BRIDGE_SITE_DOWN = "\"error\":";
    }
}
