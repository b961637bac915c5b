/*
 * The budget axis that ComprasPresupuestoDatos compares its `eje` argument against. Written from its
 * callers: the branch axis, named as the data class's own comments name it; any other value is the
 * user axis.
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class AlcancePresupuestoCompras
{
    public const string Sucursal = "Sucursal";
}
