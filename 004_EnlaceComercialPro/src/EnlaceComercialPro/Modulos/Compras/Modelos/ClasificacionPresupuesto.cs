/*
 * The budget axes the PresupuestoDisponible piece of ComprasFlujoController reads its ceilings under, written from its
 * caller: the branch axis is the one ComprasPresupuestoDatos knows (AlcancePresupuestoCompras.Sucursal);
 * the plant axis is named as the caller names it.
 */
using EnlaceComercialPro.Modulos.Compras.Datos;

namespace EnlaceComercialPro.Modulos.Compras.Modelos;

public static class ClasificacionPresupuesto
{
    public const string TablaSucursal = AlcancePresupuestoCompras.Sucursal;
    public const string TablaPlanta = "Planta";
}
