/*
 * The received-CFDI registration steps ComprasFlujoController delegates to, written from its callers:
 * the alta in the destination company (needs the bridge's operation token), the idempotent FinLedger
 * row of a purchase CFDI and the minimal CFD document beside an OP31. The insert statements are not
 * in the source (ComprasFlujoSql, compile-only).
 */
using System.Data;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class AltaRecibidoUniversal
{
    /// <summary>Sin opToken no hay destino para el alta: lanza InvalidOperationException (el llamador lo omite).</summary>
    internal static Task<(long OpId, string Udocumento)> DarDeAltaAsync(string xml, string rfcDestino, string? opToken)
    {
        if (string.IsNullOrWhiteSpace(opToken))
            throw new InvalidOperationException("Sin opToken no hay destino para el alta del recibido.");
        if (string.IsNullOrWhiteSpace(xml))
            throw new ArgumentException("Falta el XML del CFDI.", nameof(xml));
        throw new InvalidOperationException($"El destino del opToken para {rfcDestino} no está disponible.");
    }

    internal static async Task RegistrarCfdiSiNoExiste(SqlConnection db, CfdiPayload cfdi)
    {
        await using (var q = new SqlCommand("SELECT COUNT(*) FROM dbo.FinLedgerCfdi WHERE ModuloId=N'COMPRAS' AND EmpresaId=N'E02' AND Uuid=@u", db))
        {
            q.Parameters.Add("@u", SqlDbType.NVarChar).Value = cfdi.Uuid;
            if (Convert.ToInt32(await q.ExecuteScalarAsync()) > 0) return;
        }
        await using var ins = new SqlCommand(ComprasFlujoSql.RegistrarCfdiLedger, db);
        Parametros(ins, cfdi);
        await ins.ExecuteNonQueryAsync();
    }

    internal static async Task CrearDocDocumentCFD(SqlConnection db, long docId, CfdiPayload c)
    {
        await using var ins = new SqlCommand(ComprasFlujoSql.CrearDocumentoCfd, db);
        ins.Parameters.Add("@doc", SqlDbType.BigInt).Value = docId;
        ins.Parameters.Add("@tipoDoc", SqlDbType.Int).Value = 10;
        Parametros(ins, c);
        await ins.ExecuteNonQueryAsync();
    }

    private static void Parametros(SqlCommand cmd, CfdiPayload c)
    {
        cmd.Parameters.Add("@u", SqlDbType.NVarChar, 40).Value = c.Uuid;
        cmd.Parameters.Add("@rfcE", SqlDbType.NVarChar, 13).Value = c.RfcEmisor;
        cmd.Parameters.Add("@rfcR", SqlDbType.NVarChar, 13).Value = c.RfcReceptor;
        cmd.Parameters.Add("@fecha", SqlDbType.NVarChar, 30).Value = c.Fecha;
        cmd.Parameters.Add("@total", SqlDbType.Decimal).Value = c.Total;
        cmd.Parameters.Add("@moneda", SqlDbType.NVarChar, 8).Value = c.Moneda;
        cmd.Parameters.Add("@op", SqlDbType.BigInt).Value = c.OperacionId;
        cmd.Parameters.Add("@udoc", SqlDbType.NVarChar, 80).Value = c.Udocumento;
        cmd.Parameters.Add("@xml", SqlDbType.NVarChar, -1).Value = c.Xml;
    }
}
