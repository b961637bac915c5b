/*
 * ProductoCrudHelpers, written from its caller (ProductosSDKController.ImportacionEjecutar.cs): the SAT product/service
 * and unit keys of the rows that the catalogues hold, read by the import engine's
 * ProductosImportDatos.ClavesSatValidasAsync inside the import's transaction.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ProductoCrudHelpers
{
    public static Task<(HashSet<string> Numericas, HashSet<string> Todas)> CodigosUsadosEnTablasAsync(SqlConnection db,
        IEnumerable<ImportRow> filas, SqlTransaction tx)
        => ProductosImportDatos.ClavesSatValidasAsync(db, filas, tx);
}
