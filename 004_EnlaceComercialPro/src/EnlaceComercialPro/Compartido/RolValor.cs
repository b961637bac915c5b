/*
 * The portal's role values; each Description holds the text the role claim carries. Written from
 * its callers (VentasPageController), which name only the customer role.
 */
using System.ComponentModel;

namespace EnlaceComercialPro;

public enum RolValor
{
    [Description("Cliente")]
    Cliente,
}
