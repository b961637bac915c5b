/*
 * PlantillasCfdiService, written from its caller (FinanzasController.Imprimir, Print): the HTML template
 * of a CFDI's printed form. By document type it reads vwCPPrintFormat as the older factura-pdf
 * action does; the per-module template's SQL is not in the source (FinanzasControladoresSql,
 * compile-only).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Tenant;

public static class PlantillasCfdiService
{
    public static Task<string?> ObtenerRutaPlantillaAsync(SqlConnection cn, int tipoDocumento)
        => cn.QueryFirstOrDefaultAsync<string?>(@"
            SELECT TOP 1 FileName FROM vwCPPrintFormat
            WHERE DocumentType = @tipoDocumento AND FileName IS NOT NULL AND FileName <> ''
            ORDER BY DefaultTemplate DESC, TemplateID DESC", new { tipoDocumento });

    public static Task<string?> ObtenerRutaPlantillaModuloAsync(SqlConnection cn, long moduleId)
        => cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.PlantillaModulo, new { moduleId });
}
