/*
 * Adds the issuer's fiscal address and tax-regime fields to a dictionary of print tokens.
 * AgregarTokensAsync reads the address by issuer id and then the regime by document id. Each row
 * goes through AgregarFila, which copies only the listed columns. Each query has its own empty
 * catch, so a failed address read still lets the regime be read, and no error reaches the caller.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturaImpresionDatos
{
    /// <summary>
    /// Only these column names become tokens, each written under the key "fact." plus the name. Any
    /// other column a query returns is ignored.
    /// </summary>
    public static readonly string[] Columnas =
    {
        "EmisorNumeroCertificado","EmisorNoCertificadoSAT",
        "EmisorDomicilioFiscalCalle","EmisorDomicilioFiscalNoExterior","EmisorDomicilioFiscalNoInterior",
        "EmisorDomicilioFiscalColonia","EmisorDomicilioFiscalMunicipio","EmisorDomicilioFiscalEstado",
        "EmisorDomicilioFiscalCodigoPostal","EmisorDomicilioFiscalPais",
        "EmisorRegimenFiscalClave","EmisorRegimenFiscalDescripcion"
    };

    private const string SqlDomicilioFiscal = @"
            SELECT ISNULL(mi.AddressFiscalStreet,'') AS EmisorDomicilioFiscalCalle, ISNULL(mi.AddressFiscalExtNumber,'') AS EmisorDomicilioFiscalNoExterior,
                   ISNULL(mi.AddressFiscalIntNumber,'') AS EmisorDomicilioFiscalNoInterior, ISNULL(mi.AddressFiscalCity,'') AS EmisorDomicilioFiscalColonia,
                   ISNULL(mi.AddressFiscalMunicipality,'') AS EmisorDomicilioFiscalMunicipio, ISNULL(mi.AddressFiscalStateProvince,'') AS EmisorDomicilioFiscalEstado,
                   ISNULL(mi.AddressFiscalZipCode,'') AS EmisorDomicilioFiscalCodigoPostal, ISNULL(mi.AddressFiscalCountryName,'') AS EmisorDomicilioFiscalPais
            FROM orgBusinessEntityMainInfo mi WHERE mi.BusinessEntityID = @id";

    public static async Task AgregarTokensAsync(IDbConnection db, long docId, long emisorId,
        IDictionary<string, string> extra, Func<string, string> esc)
    {
        var destino = new Destino { extra = extra, esc = esc };
        try
        {
            // With no matching issuer the result is null, so the pattern check below fails and
            // nothing is added. ISNULL turns missing address parts into empty strings, and those
            // are skipped later.
            var f = await db.QueryFirstOrDefaultAsync<dynamic>(SqlDomicilioFiscal, new { id = emisorId });
            if (f is System.Collections.Generic.IDictionary<string, object> fm)
                AgregarFila(fm, ref destino);
        }
        catch { }
        try
        {
            var r = await db.QueryFirstOrDefaultAsync<dynamic>(
                @"SELECT RegimeFiscalClave AS EmisorRegimenFiscalClave, RegimeFiscalDescripcion AS EmisorRegimenFiscalDescripcion
                  FROM fiscalFacturas WHERE DocumentID = @id", new { id = docId });
            if (r is System.Collections.Generic.IDictionary<string, object> rm)
                AgregarFila(rm, ref destino);
        }
        catch { }
    }

    private static void AgregarFila(System.Collections.Generic.IDictionary<string, object> fila, ref Destino a)
    {
        // Values that are null, not strings or only spaces are skipped. Kept values are trimmed
        // and passed through esc, and they replace any earlier entry with the same key. For
        // example, "  Centro " becomes extra["fact.EmisorDomicilioFiscalColonia"] = esc("Centro").
        foreach (var col in Columnas)
            if (fila.TryGetValue(col, out var v) && v is string s && s.Trim() != "")
                a.extra[$"fact.{col}"] = a.esc(s.Trim());
    }

    private struct Destino
    {
        public IDictionary<string, string> extra;
        public Func<string, string> esc;
    }
}
