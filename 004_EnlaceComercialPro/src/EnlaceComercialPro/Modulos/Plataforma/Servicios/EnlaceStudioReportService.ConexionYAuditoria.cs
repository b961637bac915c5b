/*
 * Opens a read-only connection by checking that the reader database user exists, ensuring the
 * Studio tables at most once every ten minutes per database, and then switching the connection to
 * that user and confirming the switch took effect. The nested visitor spots table references that
 * name another database or server. Each report run is written to an audit table over a separate
 * configured connection. Report definitions are loaded by key on that configured connection,
 * together with their ordered parameters and columns.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using System.Data;
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public partial class EnlaceStudioReportService
{
    private sealed partial class DetectorExternoVisitor : TSqlFragmentVisitor
    {
        /// <summary>
        /// Only the first match is kept: a name with more than two parts (Otra.dbo.Tabla has three
        /// identifiers) or with a database or server part sets Detectado, and Detectado stops later matches
        /// from overwriting Objeto.
        /// </summary>
        public override void Visit(SchemaObjectName node)
        {
            if ((node.Identifiers != null && node.Identifiers.Count > 2)
                || node.DatabaseIdentifier != null || node.ServerIdentifier != null)
            { if (!Detectado) { Detectado = true; Objeto = string.Join(".", node.Identifiers?.Select(i => i.Value) ?? Enumerable.Empty<string>()); } }
            // Calling the base visit keeps the walk going through the child nodes.
            base.Visit(node);
        }
    }

    /// <summary>
    /// The caller owns the returned open connection and must dispose it; on any failure the
    /// connection is disposed here and the exception is rethrown.
    /// </summary>
    private async Task<SqlConnection> AbrirEsquemaPersonalizadoAsync()
    {
        var con = new SqlConnection(ConexionEsquemaPersonalizado());
        try
        {
            await con.OpenAsync();
            using (var chk = new SqlCommand("SELECT COUNT(*) FROM sys.database_principals WHERE name = @usuario", con))
            {
                chk.Parameters.Add(new SqlParameter("@usuario", SqlDbType.NVarChar, 128) { Value = "enlace_studio_lector" });
                // Anything other than exactly one matching principal means the reader user is
                // missing.
                var existe = Convert.ToInt32(await chk.ExecuteScalarAsync()) == 1;
                if (!existe)
                    throw new RequiereEsquemaPersonalizadoException();
            }
            // This runs before EXECUTE AS, so the schema procedure uses the rights of the
            // connection's own login rather than those of the reader user.
            await AsegurarEsquemaPersonalizadoAsync(con);
            using (var cmd = new SqlCommand("EXECUTE AS USER = 'enlace_studio_lector';", con))
            {
                await cmd.ExecuteNonQueryAsync();
            }
            using (var chk = new SqlCommand("SELECT USER_NAME()", con))
            {
                // Checks that the impersonation really took effect; case is ignored in the
                // comparison.
                if (!string.Equals(Convert.ToString(await chk.ExecuteScalarAsync()), "enlace_studio_lector", StringComparison.OrdinalIgnoreCase))
                    throw new RequiereEsquemaPersonalizadoException();
            }
            return con;
        }
        catch
        {
            con.Dispose();
            throw;
        }
    }

    private async Task AsegurarEsquemaPersonalizadoAsync(SqlConnection con)
    {
        // The database name is the cache key, and an empty string is used when it is null.
        var dbName = con.Database ?? "";
        // Una BD verificada hace poco no se vuelve a revisar.
        if (_esquemaVerificado.TryGetValue(dbName, out var verificadoEn) && DateTime.UtcNow - verificadoEn < TimeSpan.FromMinutes(10)) return;
        try
        {
            using (var cmd = new SqlCommand("EXEC dbo.EnlaceStudio_AsegurarEsquema;", con))
            {
                cmd.CommandTimeout = 240;
                await cmd.ExecuteNonQueryAsync();
            }
            using (var chk = new SqlCommand("SELECT (CASE WHEN OBJECT_ID(N'dbo.EnlaceStudioColumnAlias', N'U') IS NULL THEN 1 ELSE 0 END) + (CASE WHEN OBJECT_ID(N'dbo.EnlaceStudioReportExecution', N'U') IS NULL THEN 1 ELSE 0 END)", con))
            {
                chk.CommandTimeout = 240;
                // Each query term adds 1 for a missing table, so the result is 0, 1 or 2.
                var faltantes = Convert.ToInt32(await chk.ExecuteScalarAsync());
                if (faltantes > 0)
                {
                    _log.LogWarning("Faltan {Faltantes} objetos del esquema de Studio en {Base}", faltantes, dbName);
                    throw new RequiereEsquemaPersonalizadoException();
                }
            }
            // The time is stored only after both checks pass, so a failed attempt is tried again
            // on the next call.
            _esquemaVerificado[dbName] = DateTime.UtcNow;
        }
        catch (RequiereEsquemaPersonalizadoException)
        {
            throw;
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "No se pudo asegurar el esquema de Studio en {Base}", dbName);
            // Any other error is logged and rethrown as the same exception type, so callers only
            // need to handle one kind of failure.
            throw new RequiereEsquemaPersonalizadoException();
        }
    }

    /// <summary>
    /// Never throws: every error is caught and logged, so a failure to write the audit does not
    /// fail the report run.
    /// </summary>
    private async Task AuditarAsync(string? sqlText, int? reportId, int? userId, int rows, bool trunc, int status, string? error)
    {
        try
        {
            using var con = new SqlConnection(ConexionEnlaceStudioConfigurada());
            var sqlHash = sqlText == null ? null : CalcularHashSql(sqlText);
            var sqlFrag = FragmentoSql(sqlText);
            try
            {
                await con.ExecuteAsync(
                    "EXEC dbo.EnlaceStudio_RegistrarEjecucion @reportId, @userId, @rows, @trunc, @status, @error, @sqlHash, @sqlFrag",
                    new { reportId, userId, rows, trunc, status, error, sqlHash, sqlFrag });
            }
            catch (SqlException ex) when (ex.Number == 2809)
            {
                // When the procedure call fails with SQL error 2809, the row is inserted directly
                // instead, without the hash and the SQL fragment.
                await con.ExecuteAsync(
                    "INSERT INTO dbo.EnlaceStudioReportExecution(ReportId, UsuarioMigracionId, ExecutedAtUtc, [Rows], Truncated, Status, ErrorMessage) VALUES(@reportId, @userId, SYSUTCDATETIME(), @rows, @trunc, @status, @error)",
                    new { reportId, userId, rows, trunc, status, error });
            }
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "No se pudo persistir la auditoría de Studio");
        }
    }

    private async Task<DefinicionReporte?> ObtenerReportePorAppKeyAsync(string appKey)
    {
        using var con = new SqlConnection(ConexionEnlaceStudioConfigurada());
        // Takes a single row even if several reports share the key; when there is none, it returns
        // null before the child queries run.
        var reporte = await con.QueryFirstOrDefaultAsync<DefinicionReporte>(
            "SELECT TOP 1 * FROM dbo.EnlaceStudioReport WHERE AppKey = @appKey",
            new { appKey });
        if (reporte == null) return null;
        // Parameters are sorted by OrdinalPosition and columns by ColumnOrder, so callers get them
        // in their defined order.
        reporte.Params = (await con.QueryAsync<Parametro>(
            "SELECT * FROM dbo.EnlaceStudioReportParameter WHERE ReportId = @id ORDER BY OrdinalPosition",
            new { id = reporte.ReportId })).ToList();
        reporte.Columns = (await con.QueryAsync<Columna>(
            "SELECT * FROM dbo.EnlaceStudioReportColumn WHERE ReportId = @id ORDER BY ColumnOrder",
            new { id = reporte.ReportId })).ToList();
        return reporte;
    }
}
