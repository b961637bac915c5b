/*
 * The currency id of a SAT currency code, as FacturasEdicionServicio asks for it when the currency
 * table has no row: the known currencies of FacturasEdicionReglas; null for any other code.
 */
namespace SynoBex.Modulos.Facturacion.Servicios;

public static class MonedaSatACatalogo
{
    public static long? MonedaIdDbPara(string monedaCode) => FacturasEdicionReglas.MonedaConocida(monedaCode);
}
