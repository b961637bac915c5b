/*
 * Reads the source data for cloning an invoice: its header, its CFDI fields, its line items, a
 * currency key and a customer's defaults. Each read runs its own stored SQL with the ids bound as
 * parameters. Every method runs one query on the caller's connection, so the caller decides the
 * order of the reads and any transaction around them.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasClonarDatos
{
    public static Task<dynamic?> CabeceraAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerCabeceraSql.Clonar, new { documentId });

    public static Task<string?> ClaveMonedaLegadoAsync(IDbConnection db, long currencyId) =>
        db.QueryFirstOrDefaultAsync<string>(ObtenerClaveMonedaLegadoSql.Clonar, new { cid = currencyId });

    /// <summary>
    /// Datos del CFDI para clonar; incluye solo columnas existentes del catálogo.
    /// </summary>
    public static Task<dynamic?> CfdAsync(IDbConnection db, long documentId, ISet<string> cfdCols)
    {
        // The four base columns are always selected. Each optional column is appended only when
        // the caller's set reports it, in this fixed order, and every name comes from a constant
        // rather than from the set.
        var ok = new List<string>
        {
            FacturasConsultasSql.SerieCFD, FacturasConsultasSql.FolioCFD, FacturasConsultasSql.IdCliente, FacturasConsultasSql.IdMoneda,
        };
        if (cfdCols.Contains(FacturasConsultasSql.UsoCfdi))
        {
            ok.Add(FacturasConsultasSql.UsoCfdi);
        }

        if (cfdCols.Contains(FacturasConsultasSql.RegimenFiscalReceptor))
        {
            ok.Add(FacturasConsultasSql.RegimenFiscalReceptor);
        }

        if (cfdCols.Contains(FacturasConsultasSql.LugarExpedicion))
        {
            ok.Add(FacturasConsultasSql.LugarExpedicion);
        }

        if (cfdCols.Contains(FacturasConsultasSql.FormaPago))
        {
            ok.Add(FacturasConsultasSql.FormaPago);
        }

        if (cfdCols.Contains(FacturasConsultasSql.MetodoPago))
        {
            ok.Add(FacturasConsultasSql.MetodoPago);
        }

        // The comma-joined list fills the placeholder in the stored format string. For example, a
        // set holding only MetodoPago gives the four base columns followed by MetodoPago.
        var sqlCfd = string.Format(ObtenerCfdParaClonarSql.ConColumnas, string.Join(", ", ok));
        return db.QueryFirstOrDefaultAsync<dynamic>(sqlCfd, new { documentId });
    }

    public static async Task<List<dynamic>> PartidasAsync(IDbConnection db, long documentId, bool tieneItemCFDiSAT)
    {
        // tieneItemCFDiSAT picks between two item queries, and both bind only documentId.
        var sqlPart = tieneItemCFDiSAT ? PartidasClonarSql.ConItemCFDiSAT : PartidasClonarSql.SimplePorDocumento;
        var resultado = await db.QueryAsync<dynamic>(sqlPart, new { documentId });
        // Copies the returned rows into the List<dynamic> that callers receive.
        return new List<dynamic>(resultado);
    }

    public static Task<dynamic?> DefaultsClienteAsync(IDbConnection db, long clienteId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerDefaultsClienteSql.Clonar, new { cli = clienteId });
}
