/*
 * Compile-only stand-in for the statements ComprasCfdiRecibidoDatos names but whose text is not in
 * the source: each answers "", so storing a received CFDI does not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class ComprasCfdiRecibidoDatos
{
    private static string SqlInsertarCfdi => "";
    private static string SqlInsertarConcepto => "";
    private static string SqlInsertarFiscales => "";
}
