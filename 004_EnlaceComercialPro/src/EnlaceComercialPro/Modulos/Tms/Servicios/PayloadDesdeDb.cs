/*
 * Bridge payload of a stored Carta Porte (CartaPorteController.XmlComplemento): the waybill row
 * and its complements (dbo.CP_CARTAPORTECOMPLEMENTO, the table the controller's own SQL uses),
 * rebuilt on every call. Written from its caller.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class PayloadDesdeDb
{
    public static async Task<object> ConstruirAsync(SqlConnection conn, CpCartaPorteRow row, string host, int port)
    {
        var complementos = (await conn.QueryAsync(
            "SELECT * FROM dbo.CP_CARTAPORTECOMPLEMENTO WHERE CP_CARTAPORTE_ID=@id", new { id = row.CP_CARTAPORTE_ID }))
            .Cast<IDictionary<string, object>>().ToList();
        return new
        {
            cartaPorteId = row.CP_CARTAPORTE_ID,
            documentoOrigenId = row.DOCUMENTOORIGENID ?? 0,
            folioFiscal = row.FOLIOFISCAL ?? "",
            timbrar = false,
            complementos,
            origen = new { host, port },
        };
    }
}
