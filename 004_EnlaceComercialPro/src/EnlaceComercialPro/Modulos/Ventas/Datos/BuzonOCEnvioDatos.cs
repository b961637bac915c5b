/*
 * Reads a byte payload and a name for an inbox entry paired with an invoice document id; when no
 * row matches, both come back null.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCEnvioDatos
{
    public static Task<(byte[]? Bytes, string? Nombre)> OcLigadaAFacturaAsync(IDbConnection c,
        int idEntrante, long documentId) =>
        c.QueryFirstOrDefaultAsync<(byte[]?, string?)>(SqlEBOEnvio.OcLigadaAFactura,
            new { id = idEntrante, doc = documentId });
}
