/*
 * Reads the owned company's identity from the commercial database: its name and external id, its
 * tax ID or all of its tax IDs, the logo for an invoice issuer, and the linked accounting database
 * name. A tax ID comes from the trimmed OfficialNumber, or else from BusinessEntityKey, but only
 * when that key holds a letter, and is then upper-cased. LeerAsync opens its own connection from a
 * connection string. The other methods run on a connection the caller supplies.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Identidad operativa y ligaduras del tenant.
/// Resolver el tenant actual (comercial.orgBusinessEntity), la BD asignada
/// (api.TenantLigaduras) y la ligadura a Sistema Britevex.
/// </summary>
public static class EmpresaPropiaDatos
{
    /// <summary>Expresión SQL reutilizable para el RFC propio según el layout real.</summary>
    public const string ExprRfc =
        "UPPER(LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(m.OfficialNumber)),''), " +
        "CASE WHEN b.BusinessEntityKey LIKE '%[A-Za-z]%' THEN LTRIM(RTRIM(b.BusinessEntityKey)) END, ''))))";

    /// <summary>
    /// Picks the owned entity with the lowest BusinessEntityID. Example: OfficialNumber ' ' with
    /// key 'abc1' gives 'ABC1', while key '12345' with no OfficialNumber gives ''.
    /// </summary>
    public const string SqlRfcPropio =
        "SELECT TOP 1 " + ExprRfc + @"
              FROM orgBusinessEntity b LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID
              WHERE b.IsOwned = 1 ORDER BY b.BusinessEntityID";

    /// <summary>Nombre + CraId: el id externo sirve de alias para resolver la
    /// BD Britevex ligada (tenantLigaduras guarda CraId en ClienteIdRef).</summary>
    public static async Task<(string Nombre, string CraId)> LeerAsync(string conexion)
    {
        // Dapper opens the connection for the query, and await using disposes it when the method
        // ends.
        await using var db = new SqlConnection(conexion);
        // NULLIF turns an empty Name into null so CommercialName is used instead, and the INNER
        // JOIN skips owned entities without a generic-info row.
        var fila = await db.QueryFirstOrDefaultAsync<(string, string)>(@"
            SELECT TOP 1 COALESCE(NULLIF(g.Name,''), i.CommercialName, '') AS Nombre,
                   COALESCE(i.OutsideSystemID, '') AS CraId
              FROM orgBusinessEntity e
              INNER JOIN orgBusinessEntityGenericInfo g ON g.BusinessEntityID = e.BusinessEntityID
              LEFT JOIN orgBusinessEntityMainInfo i ON i.BusinessEntityID = e.BusinessEntityID
              WHERE e.IsOwned = 1");
        // With no matching row the tuple holds nulls, which gives ("", ""); only the name is
        // upper-cased.
        return ((fila.Item1 ?? "").Trim().ToUpperInvariant(), (fila.Item2 ?? "").Trim());
    }

    /// <summary>RFC propio desde una conexión CON base ya abierta.</summary>
    public static async Task<string?> RfcPropioAsync(IDbConnection dbComercial)
        => (await dbComercial.QueryFirstOrDefaultAsync<string>(SqlRfcPropio) ?? "").Trim().ToUpperInvariant();

    /// <summary>Todos los RFC emisores propios (más de uno pasa: emitió con varios
    /// RFC en el rango comparado). DISTINCT + TRIM.</summary>
    public static async Task<List<string>> RfcsPropiosAsync(IDbConnection dbComercial)
    {
        // Applies the same rule as ExprRfc, written inline, over every owned entity.
        var filas = await dbComercial.QueryAsync<string>(@"
            SELECT DISTINCT UPPER(LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(m.OfficialNumber)),''),
                   CASE WHEN b.BusinessEntityKey LIKE '%[A-Za-z]%' THEN LTRIM(RTRIM(b.BusinessEntityKey)) END, '')))) AS Rfc
              FROM orgBusinessEntity b
              LEFT JOIN orgBusinessEntityMainInfo m ON m.BusinessEntityID = b.BusinessEntityID
              WHERE b.IsOwned = 1");
        // Drops the '' produced when neither source has a value, then normalizes and removes
        // duplicates again on the client.
        return filas.Where(r => !string.IsNullOrWhiteSpace(r)).Select(r => r.Trim().ToUpperInvariant()).Distinct().ToList();
    }

    /// <summary>Logo de la empresa EMISORA de un CFDI: el logo vive por emisor,
    /// NO por la empresa propia del login. Cadena: override de
    /// comercial.FacturaLogosEmisor > PNG de comercial.EmpresaLogos > logo de la
    /// plantilla en la nube.</summary>
    public static async Task<string?> LogoEmisorAsync(IDbConnection dbComercial, string rfcEmisor)
    {
        // The SELECT has no FROM, so it always returns exactly one row. Each subquery yields null
        // when nothing matches, except the cloud logo, which COALESCE turns into ''.
        var fila = await dbComercial.QueryFirstOrDefaultAsync<(string? Override, string? Png, string? Cloud)>(@"
            SELECT (SELECT TOP 1 Hr FROM comercial.FacturaLogosEmisor WHERE Rfc = @Rfc AND Activo = 1 ORDER BY Orden),
                   (SELECT TOP 1 PngDataUrl FROM comercial.EmpresaLogos WHERE Rfc = @Rfc AND Activo = 1),
                   COALESCE((SELECT LogoHoriz FROM api.LogosFacturaCloud WHERE rfc_emisor = @Rfc), ''),
                   '', '', ''",
            new { Rfc = (rfcEmisor ?? "").Trim().ToUpperInvariant() });
        // The override wins, then the PNG, then the cloud logo; with no logo anywhere the result
        // is an empty string, not null.
        return fila.Override ?? fila.Png ?? fila.Cloud;
    }

    /// <summary>BD Britevex ligada al Id externo (tenantLigaduras.ClienteIdRef).</summary>
    public static Task<string?> DbContabilidadLigadaAsync(IDbConnection dbComercial, string rfc)
        => dbComercial.QueryFirstOrDefaultAsync<string>(@"
            SELECT TOP 1 NombreBaseDatos FROM api.TenantLigaduras
             WHERE SistemaERPId = 3 AND LigadoEnERP = 1 AND ClienteIdRef = @rfc
               AND NombreBaseDatos IS NOT NULL AND NombreBaseDatos <> ''
             ORDER BY TenantLigaduraId", new { rfc });
}
