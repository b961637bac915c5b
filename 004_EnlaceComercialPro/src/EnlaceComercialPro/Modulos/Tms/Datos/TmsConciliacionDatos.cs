/*
 * Reads a trip and its expenses, finds supplier tax invoices (CFDIs) in a separately named
 * metadata database, and writes or clears the invoice link on an expense. The single-UUID,
 * UUID-list and date-window lookups share one column list and one validity filter, built from the
 * private SQL fragments below, and each is limited to the issuer RFC passed in. The metadata
 * database name goes into the SQL as bracketed text, while every value is sent as a Dapper
 * parameter. Linking by UUID returns the rows it changed, so zero means the expense ID matched
 * nothing. When only a subtotal is given, the tax is derived as total minus subtotal: a total of
 * 1160 with a subtotal of 1000 stores 160.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

/// <summary>
/// Consultas/mutaciones de la conciliación "viaje ↔ CFDI SAT". Las tablas de
/// CFDIs se consultan server-side contra la base de metadatos indicada.
/// </summary>
public static class TmsConciliacionDatos
{
    /// <summary>
    /// Takes the owned business entity with the lowest ID. Its trimmed official number wins when
    /// not blank. Otherwise the entity key is used, but only if it contains a letter. Otherwise the
    /// result is an empty string, so an owned entity always yields a row, never NULL. The chosen
    /// value is trimmed again and uppercased.
    /// </summary>
    private const string SqlRfcEmpresa = "SELECT TOP 1 UPPER(LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(m.OfficialNumber)),''), CASE WHEN b.BusinessEntityKey LIKE '%[A-Za-z]%' THEN LTRIM(RTRIM(b.BusinessEntityKey)) END, ''))))\n              FROM orgBusinessEntity b LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID\n              WHERE b.IsOwned = 1 ORDER BY b.BusinessEntityID";

    /// <summary>
    /// Net subtotal is Subtotal minus Descuento, with a missing discount read as 0: 1000 and 50
    /// give 950. A subtotal that is NULL, zero or negative yields NULL instead. It expects the
    /// alias c for the invoice table.
    /// </summary>
    private const string SqlSubtotalNeto = "CAST(CASE WHEN ISNULL(c.Subtotal,0) > 0 THEN c.Subtotal - ISNULL(c.Descuento,0) END AS decimal(18,2)) AS Subtotal";

    /// <summary>
    /// Keeps only income invoices ('I') in pesos, counting a blank currency as pesos. Their status
    /// must be absent, or neither start with 'Cancelado' nor equal 'Plazo vencido'. Because the
    /// status table is left-joined as d, an invoice with no status row passes. The leading and
    /// trailing spaces matter, since callers append AND right after this text.
    /// </summary>
    private const string SqlFiltroVigente = " c.TipoComprobante='I'\n               AND ISNULL(c.Moneda,'') IN ('','MXN','Peso Mexicano')\n               AND (d.CancelStatus IS NULL OR (d.CancelStatus NOT LIKE 'Cancelado%' AND d.CancelStatus <> 'Plazo vencido')) ";

    /// <summary>Un viaje + nombre comercial visible de la unidad.</summary>
    public static Task<TmsViaje?> ViajeAsync(IDbConnection db, int viajeId) =>
        db.QueryFirstOrDefaultAsync<TmsViaje>("""
            SELECT v.ID AS Id, v.Folio, v.FechaCarga, COALESCE(NULLIF(u.Nombre,''), v.Unidad) AS UnidadNombre
            FROM dbo.Viaje v LEFT JOIN dbo.lite_Unidades u ON u.Unidad = v.Unidad WHERE v.ID = @id
            """, new { id = viajeId });

    /// <summary>Los gastos de un viaje, conciliados o no.</summary>
    public static async Task<List<TmsGastoPorConciliar>> GastosPorConciliarAsync(IDbConnection db, int viajeId) =>
        (await db.QueryAsync<TmsGastoPorConciliar>("""
            SELECT g.ID AS GastoId, g.ConceptoGasto, g.Importe, g.Fecha,
                   g.CFDIConciliadoUUID, g.CFDIConciliadoYaNoPasa AS YaNoPasaCache,
                   N.Intentos, COALESCE(N.TieneProveedor,0) AS TieneProveedor
            FROM dbo.Gasto g
            OUTER APPLY (
                SELECT COUNT(1) AS Intentos,
                       CAST(MAX(CASE WHEN s.Proveedor IS NOT NULL THEN 1 ELSE 0 END) AS bit) AS TieneProveedor
                FROM dbo.ScorecardViajeGastoCorreo sc
                LEFT JOIN dbo.Socio s ON s.ClaveCorta = sc.ProveedorClaveCorta
                WHERE sc.GastoID = g.ID
            ) N
            WHERE g.Viaje = @v AND g.Eliminado = 0
            ORDER BY g.Fecha, g.ID
            """, new { v = viajeId })).ToList();

    /// <summary>El RFC de la empresa propietaria, en mayúsculas; vacío si no hay.</summary>
    public static async Task<string> RfcEmpresaAsync(IDbConnection db)
    {
        // With no owned entity the query gives NULL.
        var raw = await db.QueryFirstOrDefaultAsync<string>(SqlRfcEmpresa);
        // Callers therefore see an empty string both when there is no owned entity and when that
        // entity has no usable RFC.
        return raw ?? "";
    }

    /// <summary>UUIDs (timbres SAT) ya conciliados en algún gasto, normalizados a
    /// mayúsculas.</summary>
    public static async Task<List<string>> UuidsYaConciliadosAsync(IDbConnection db) =>
        (await db.QueryAsync<string>("SELECT DISTINCT CFDIConciliadoUUID FROM dbo.Gasto WHERE CFDIConciliadoUUID IS NOT NULL"))
            .Where(x => !string.IsNullOrWhiteSpace(x)).Select(x => x.Trim().ToUpperInvariant()).ToList();

    /// <summary>Datos de UN CFDI por UUID en `{dbMeta}.dbo.CFDIsRegistrados`, solo si
    /// es un Ingreso vigente en pesos del RFC indicado.</summary>
    public static Task<TmsCfdiCandidato?> CfdiPorUuidAsync(IDbConnection da, string dbMeta, string empRfc, string uuid) =>
        da.QueryFirstOrDefaultAsync<TmsCfdiCandidato>($"""
            SELECT c.Uuid, {SqlSubtotalNeto}, NumeroTotal, Folio, Fecha, Serie, FileName, TipoComprobante, Moneda, NombreEmisor
            FROM {NombreBaseSeguro(dbMeta)}.dbo.CFDIsRegistrados c
            LEFT JOIN {NombreBaseSeguro(dbMeta)}.dbo.CFDIsEstatus d ON d.Uuid = c.Uuid
            WHERE c.Uuid = @u AND c.RFCEmisor = @emp AND {SqlFiltroVigente}
            """, new { u = uuid, emp = empRfc });

    /// <summary>CFDIs candidatos de la base de metadatos dentro de la ventana de
    /// fechas: solo Ingresos vigentes en pesos del RFC indicado.</summary>
    public static async Task<List<TmsCfdiCandidato>> CandidatosPorMontoAsync(
        IDbConnection da, string dbMeta, string empRfc, DateTime d1, DateTime d2, decimal minImp, decimal maxImp, DateTime fechaRef)
    {
        // Both ends of the window are inclusive under BETWEEN. If Fecha carries a time, a d2 at
        // midnight leaves out invoices later that same day.
        var rows = await da.QueryAsync<TmsCfdiCandidato>($"""
            SELECT c.Uuid, {SqlSubtotalNeto}, NumeroTotal, Folio, Fecha, Serie, FileName, TipoComprobante, Moneda, NombreEmisor
            FROM {NombreBaseSeguro(dbMeta)}.dbo.CFDIsRegistrados c
            LEFT JOIN {NombreBaseSeguro(dbMeta)}.dbo.CFDIsEstatus d ON d.Uuid = c.Uuid
            WHERE c.RFCEmisor = @emp
              AND {SqlFiltroVigente}AND c.Fecha BETWEEN @d1 AND @d2
            """,
            new { emp = empRfc, d1, d2, minImp, maxImp, fechaRef });
        return rows.ToList();
    }

    /// <summary>Igual que <see cref="CandidatosPorMontoAsync"/> pero por una lista
    /// de UUIDs; excluye cancelados/no-Ingreso igual.</summary>
    public static async Task<List<TmsCfdiCandidato>> CandidatosPorUuidAsync(
        IDbConnection da, string dbMeta, string empRfc, string[] uuids)
    {
        // Dapper expands IN @uuids into one parameter per array element, and an empty array
        // matches no rows. The UUIDs are sent as given, with no trimming or case change here.
        var rows = await da.QueryAsync<TmsCfdiCandidato>($"""
            SELECT c.Uuid, {SqlSubtotalNeto}, NumeroTotal, Folio, Fecha, Serie, FileName, TipoComprobante, Moneda, NombreEmisor
            FROM {NombreBaseSeguro(dbMeta)}.dbo.CFDIsRegistrados c
            LEFT JOIN {NombreBaseSeguro(dbMeta)}.dbo.CFDIsEstatus d ON d.Uuid = c.Uuid
            WHERE c.RFCEmisor = @emp
              AND {SqlFiltroVigente}AND c.Uuid IN @uuids
            """, new { emp = empRfc, uuids });
        return rows.ToList();
    }

    /// <summary>Persiste el CFDI conciliado en el gasto.</summary>
    public static Task MarcarConciliadoAsync(IDbConnection db, int gastoId, string uuid, string rfc, string? folio,
        decimal? subtotal, decimal? iva, string? lockres) => db.ExecuteAsync("""
            UPDATE dbo.Gasto SET CFDIConciliadoUUID=@u, CFDIConciliadoRFCEmi=@r,
                                 CFDIConciliadoFolioEmi=@f, ImporteFacturado=@sub, ImporteFacturadoIva=@iva
            WHERE ID=@id
            """, new { id = gastoId, u = uuid, r = rfc, f = folio, sub = subtotal, iva, lockres });

    /// <summary>Quita la conciliación del gasto y limpia sus datos de CFDI.</summary>
    public static Task<int> DesconciliarAsync(IDbConnection db, int gastoId) =>
        db.ExecuteAsync("""
            UPDATE dbo.Gasto SET CFDIConciliadoUUID=NULL, CFDIConciliadoRFCEmi=NULL, CFDIConciliadoFolioEmi=NULL,
                                CFDIConciliadoPOP=NULL, CFDIConciliadoPOPValidado=NULL, CFDIConciliadoPOPMensajeError=NULL,
                                CFDIConciliadoPOPValidadoFecha=NULL, CFDIConciliadoYaNoPasa=0,
                                ImporteFacturado=NULL, ImporteFacturadoIva=NULL
            WHERE ID=@id
            """, new { id = gastoId });

    /// <summary>Conciliar a mano por UUID; devuelve las filas afectadas.</summary>
    public static Task<int> ConciliarPorUuidAsync(IDbConnection db, int gastoId, string uuid, string rfc,
        string? folio, decimal total, decimal? subtotal, decimal? iva, string? lockres) =>
        db.ExecuteScalarAsync<int>("""
            DECLARE @n int;
            UPDATE dbo.Gasto SET CFDIConciliadoUUID=@u, CFDIConciliadoRFCEmi=@r, CFDIConciliadoFolioEmi=@f,
                                CFDIConciliadoYaNoPasa=0, ImporteFacturado=COALESCE(@sub, @total),
                                ImporteFacturadoIva=CASE WHEN @sub IS NULL THEN NULL WHEN @iva IS NULL THEN @total - @sub ELSE @iva END
            WHERE ID=@id;
            SET @n = @@ROWCOUNT;
            SELECT @n
            """, new { id = gastoId, u = uuid, r = rfc, f = folio, total, sub = subtotal, iva, lockres });

    /// <summary>Nombre de base entre corchetes, con los corchetes internos escapados.</summary>
    private static string NombreBaseSeguro(string dbMeta)
    {
        // A null or blank name becomes [].
        var n = (dbMeta ?? "").Trim();
        // One pair of surrounding brackets is stripped and its doubled closing brackets are
        // undone, so an already bracketed name is not wrapped twice.
        if (n.Length > 1 && n[0] == '[' && n[^1] == ']') n = n[1..^1].Replace("]]", "]");
        // Every closing bracket is doubled and the result is re-wrapped: meta]x becomes [meta]]x],
        // and [meta]]x] gives the same result.
        return "[" + n.Replace("]", "]]") + "]";
    }
}
