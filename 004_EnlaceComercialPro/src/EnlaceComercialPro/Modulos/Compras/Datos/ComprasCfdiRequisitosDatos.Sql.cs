/*
 * Compile-only stand-in for the statement ComprasCfdiRequisitosDatos names but whose text is not in
 * the source: it answers "", so the supplier list of the CFDI admission rules does not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class ComprasCfdiRequisitosDatos
{
    private static string SqlListarProveedores => "";
}
