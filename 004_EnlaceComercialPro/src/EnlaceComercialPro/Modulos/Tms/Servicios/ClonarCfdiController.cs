/*
 * Creates the freight invoice document from the payload CfdiFleteService builds
 * (CartaPorteController.CrearFacturaFleteAsync). Written from its caller; the statement is not in
 * the source (CartaPorteSql answers ""), so it does not run here.
 */
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class ClonarCfdiController
{
    /// <summary>DOCUMENTOID del documento creado; InvalidOperationException si no se creó.</summary>
    public static async Task<long> CrearFacturaDesdePayloadAsync(SqlConnection db, CfdiFletePayload cfdi)
    {
        long id = await db.ExecuteScalarAsync<long?>(CartaPorteSql.CrearFacturaFlete, new
        {
            cfdi.ClienteBeid, cfdi.Moneda, cfdi.Ruta, cfdi.TipoFile, cfdi.MetodoPago, cfdi.Total,
            Uuids = string.Join(",", cfdi.UuidsRelacionados),
            Conceptos = JsonSerializer.Serialize(cfdi.Conceptos),
        }) ?? 0;
        if (id <= 0) throw new InvalidOperationException("No se pudo crear la factura de flete.");
        return id;
    }
}
