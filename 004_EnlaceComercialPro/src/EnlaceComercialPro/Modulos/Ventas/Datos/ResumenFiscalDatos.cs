/*
 * Reads one customer's fiscal and credit fields from dbo.Clientes into a ClienteFiscalLeido. It
 * first checks INFORMATION_SCHEMA so the query names only the key and version columns the table
 * really has. The row comes back as a dynamic dictionary, and local helpers turn nulls and values
 * that don't parse into empty strings or null.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using System.Data;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class ResumenFiscalDatos
{
    public static async Task<ClienteFiscalLeido?> LeerAsync(IDbConnection db, long id)
    {
        var cols = (await db.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA='dbo' AND TABLE_NAME='Clientes'")).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Key columns are tried in this order: ClaveCliente, then ClienteID, then Id. A table that
        // has both ClienteID and ClaveCliente is keyed by ClaveCliente. The name always comes from
        // these literals.
        var pkCol = cols.Contains("ClaveCliente") ? "ClaveCliente" : cols.Contains("ClienteID") ? "ClienteID" : "Id";
        var hasRowVersion = (await db.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE " +
            "TABLE_SCHEMA='dbo' AND TABLE_NAME='Clientes' AND " +
            "COLUMN_NAME IN('RowVersion','HVersion')")).Any();
        // Each version column is selected only if it exists. A missing HVersion becomes a literal
        // NULL, and a missing RowVersion is left out of the select.
        var hCol = hasRowVersion && cols.Contains("HVersion") ? "c.HVersion" : "NULL";
        var rvCol = hasRowVersion && cols.Contains("RowVersion") ? ",c.RowVersion" : "";
        var sql = "SELECT x.* FROM (SELECT ISNULL(c.RFC,'') AS RFC,ISNULL(c.RazonSocial,'') AS RazonSocial," +
                  "ISNULL(c.CodigoPostal,'') AS CodigoPostal,ISNULL(c.Colonia,'') AS Colonia," +
                  "ISNULL(c.Ciudad,'') AS Ciudad,ISNULL(c.Pais,'') AS Pais,ISNULL(c.Email,'') AS Email," +
                  "CAST(ISNULL(c.LimiteCredito,0) AS BIGINT) AS LimiteCredito,c.CondicionesPago," +
                  "ISNULL(CAST(c.DiasCredito AS INT),0) AS DiasCredito," +
                  $"{hCol} AS HVersion,c.{pkCol} AS ClienteId{rvCol} " +
                  "FROM dbo.Clientes c) x WHERE x.ClienteId=@id;";
        var r = await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { id });
        if (r is null) return null;
        var d = (IDictionary<string, object>)r;
        return new ClienteFiscalLeido(
            ClienteId: Lee("ClienteId"),
            Rfc: Lee("RFC").Trim().ToUpperInvariant(),
            RazonSocial: Lee("RazonSocial").Trim(),
            CodigoPostal: Lee("CodigoPostal"),
            Colonia: Lee("Colonia"),
            Ciudad: Lee("Ciudad"),
            Pais: Lee("Pais"),
            Email: Lee("Email"),
            LimiteCredito: Lee2("LimiteCredito").GetValueOrDefault(),
            CondicionesPago: Lee2("CondicionesPago"),
            DiasCredito: (int)Lee2("DiasCredito").GetValueOrDefault(),
            RowVersionNullable: d["HVersion"] != null || d["RowVersion"] != null);

        // A missing key or a database null gives an empty string.
        string Lee(string k) => d.TryGetValue(k, out var v) && v != null ? v.ToString()! : "";
        // Numbers are parsed through their text: 30 or "30" gives 30, while a missing key, a null
        // or text such as "30 días" gives null. The constructor call above turns that null into 0
        // for LimiteCredito and DiasCredito.
        long? Lee2(string k) => d.TryGetValue(k, out var v) && long.TryParse(v?.ToString(), out var n) ? n : null;
    }
}
