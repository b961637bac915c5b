/*
 * Builds and runs the invoice list and count queries, then reads one invoice's detail: document,
 * CFDI and SAT data, currency key, line items, taxes, print-format header and lines, issuer and
 * cancellation receipt. Listing and counting share FiltroFacturas and the same two fragment
 * helpers, which splice constant text into SQL templates, while user values travel only as
 * parameters. The CFDI readers take a set of column names that exist and build their select lists
 * from constants filtered by that set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturasConsultasDatos
{
    /// <summary>
    /// Ini and Fin are each optional, and Search counts as absent when it is null, empty or
    /// whitespace.
    /// </summary>
    public sealed record FiltroFacturas(int ClienteId, DateTime? Ini, DateTime? Fin, string? Search);

    /// <summary>
    /// Picks one of four field fragments according to which dates are present. For example, Ini set
    /// and Fin null gives FiltroListadoIniSolo, and both null gives FiltroListadoSinFechas.
    /// </summary>
    private static string FragmentoCamposFiltro(FiltroFacturas f)
    {
        if (f.Ini.HasValue && f.Fin.HasValue)
        {
            return FacturasConsultasSql.FiltroListadoIniFinConTotalPagado;
        }

        if (f.Ini.HasValue)
        {
            return FacturasConsultasSql.FiltroListadoIniSolo;
        }

        if (f.Fin.HasValue)
        {
            return FacturasConsultasSql.FiltroListadoFinSolo;
        }

        return FacturasConsultasSql.FiltroListadoSinFechas;
    }

    /// <summary>
    /// Returns an empty string for a blank Search, which erases the search marker from the
    /// template.
    /// </summary>
    private static string FragmentoBusquedaYCliente(FiltroFacturas f)
    {
        if (string.IsNullOrWhiteSpace(f.Search))
        {
            return "";
        }

        return FacturasConsultasSql.FiltroListadoBusqueda;
    }

    public static Task<IEnumerable<dynamic>> ListarAsync(
        IDbConnection db,
        FiltroFacturas f,
        bool tieneCancelReq,
        int offset,
        int limit)
    {
        var campos = FragmentoCamposFiltro(f);
        var busYCli = FragmentoBusquedaYCliente(f);
        // tieneCancelReq chooses which subquery replaces its marker in the listing template.
        var subConsultaListado = tieneCancelReq
            ? FacturasConsultasSql.SubconsultaListadoConCancelacionAsincrona
            : FacturasConsultasSql.SubconsultaListadoTrasCancelacionSincrona;

        // Each Replace swaps every occurrence of its marker for the chosen fragment. All fragments
        // are constants, so no request text enters the SQL string.
        var sql = FacturasConsultasSql.PlantillaListado
            .Replace(FacturasConsultasSql.ReemplazoFiltroCamposYSelectCliente, campos)
            .Replace(FacturasConsultasSql.ReemplazoSubconsultaListado, subConsultaListado)
            .Replace(FacturasConsultasSql.ReemplazoClausulasBusquedaCliente, busYCli);

        // Null dates are sent as DBNull.Value, so the ini and fin parameters exist in every
        // variant of the query. offset and limit pass through unchanged for paging.
        var p = new
        {
            clienteId = f.ClienteId,
            ini = (object?)f.Ini ?? DBNull.Value,
            fin = (object?)f.Fin ?? DBNull.Value,
            search = f.Search,
            offset,
            limit,
        };
        return db.QueryAsync<dynamic>(sql, p);
    }

    public static Task<long> ContarAsync(IDbConnection db, FiltroFacturas f)
    {
        var campos = FragmentoCamposFiltro(f);
        var busYCli = FragmentoBusquedaYCliente(f);
        // Uses the same filter fragments and parameters as ListarAsync, but without the subquery
        // marker, offset or limit. ExecuteScalarAsync<long> then reads the single count value.
        var sql = FacturasConsultasSql.PlantillaConteo
            .Replace(FacturasConsultasSql.ReemplazoFiltroCamposYSelectCliente, campos)
            .Replace(FacturasConsultasSql.ReemplazoClausulasBusquedaCliente, busYCli);
        var p = new
        {
            clienteId = f.ClienteId,
            ini = (object?)f.Ini ?? DBNull.Value,
            fin = (object?)f.Fin ?? DBNull.Value,
            search = f.Search,
        };
        return db.ExecuteScalarAsync<long>(sql, p);
    }

    public static Task<IEnumerable<dynamic>> ColumnasGridAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>(ObtenerColumnasGridSql.Facturas);

    public static Task<dynamic?> DocumentoAsync(IDbConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerDocumentoFacturaDetalleSql.PorId, new { id });

    /// <summary>
    /// Sólo incluye las columnas opcionales que existan.
    /// </summary>
    public static Task<dynamic?> CfdAsync(IDbConnection db, long id, ISet<string> cfdCols)
    {
        // Eleven base columns are always selected, and the five optional ones are added in fixed
        // order only when cfdCols has them. For example, a set holding only FormaPago yields the
        // base list plus FormaPago, joined with commas into the format placeholder.
        var ok = new List<string>
        {
            FacturasConsultasSql.IDCFDiSAT, FacturasConsultasSql.UUID, FacturasConsultasSql.SerieCFD, FacturasConsultasSql.FolioCFD,
            FacturasConsultasSql.IdCliente, FacturasConsultasSql.IdMoneda, FacturasConsultasSql.ProveedorTimbraFinkok, FacturasConsultasSql.NumCerSAT,
            FacturasConsultasSql.FechaTimbradoSAT, FacturasConsultasSql.SelfBilled, FacturasConsultasSql.EsFacturaGlobal,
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

        var s = string.Format(ObtenerCfdDetalleFacturaSql.ConColumnas, string.Join(", ", ok));
        return db.QueryFirstOrDefaultAsync<dynamic>(
            s,
            new { id });
    }

    /// <summary>
    /// Opcional; devuelve null si no están las columnas necesarias.
    /// </summary>
    public static async Task<dynamic?> CfdiSatAsync(IDbConnection db, long id, ISet<string> satCols2)
    {
        // Each column found in satCols2 adds a constant to the list. Except for LugarExpedicion,
        // the added name is a different constant from the one checked, such as ASerie for
        // SerieCFD.
        var c = new List<string>();
        if (satCols2.Contains(FacturasConsultasSql.LugarExpedicion))
        {
            c.Add(FacturasConsultasSql.LugarExpedicion);
        }

        if (satCols2.Contains(FacturasConsultasSql.RegimenFiscalReceptor))
        {
            c.Add(FacturasConsultasSql.ARegimenFiscalReceptor);
        }

        if (satCols2.Contains(FacturasConsultasSql.SerieCFD))
        {
            c.Add(FacturasConsultasSql.ASerie);
        }

        if (satCols2.Contains(FacturasConsultasSql.FolioCFD))
        {
            c.Add(FacturasConsultasSql.AFolio);
        }

        if (satCols2.Contains(FacturasConsultasSql.FormaPago))
        {
            c.Add(FacturasConsultasSql.AFormaPago);
        }

        // No query runs when no column was picked or IDCFDiSAT is missing, so a set holding only
        // IDCFDiSAT still returns null.
        return c.Count == 0 || !satCols2.Contains(FacturasConsultasSql.IDCFDiSAT)
            ? null
            : await db.QueryFirstOrDefaultAsync<dynamic>(
                string.Format(ObtenerCfdSatDetalleSql.ConFiltroColumnas, string.Join(", ", c)),
                new { id });
    }

    public static Task<string?> ClaveMonedaAsync(IDbConnection db, long currencyId) =>
        db.QueryFirstOrDefaultAsync<string>(ObtenerClaveMonedaPorIdSql.PorId, new { cid = currencyId });

    public static Task<IEnumerable<dynamic>> PartidasAsync(IDbConnection db, long id) =>
        db.QueryAsync<dynamic>(ObtenerPartidasFacturaSql.PorDocumento, new { id });

    public static Task<IEnumerable<dynamic>> ImpuestosAsync(IDbConnection db, long id) =>
        db.QueryAsync<dynamic>(ObtenerImpuestosFacturaSql.PorDocumento, new { id });

    public static Task<dynamic?> FormatoEncabezadoAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerFormatoEncabezadoFacturaSql.PorDocumento, new { id = documentId });

    public static Task<IEnumerable<dynamic>> FormatoPartidasAsync(IDbConnection db, long documentId) =>
        db.QueryAsync<dynamic>(ObtenerFormatoPartidasFacturaSql.PorDocumento, new { id = documentId });

    public static Task<dynamic?> EmisorAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerDatosEmisorsListSql.Emisor);

    public static Task<dynamic?> AcuseCancelacionAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync<dynamic>(ObtenerAcuseCancelacionFacturaSql.PorDocumento, new { documentId });
}
