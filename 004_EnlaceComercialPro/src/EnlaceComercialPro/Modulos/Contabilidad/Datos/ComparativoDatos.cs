/*
 * Reads and rebuilds the journal-entry comparison. InfoAsync and ListarAsync read the view named
 * by VistaComparativo, the two company lookups each read one row holding an RFC and a business
 * name, and EjecutarAsync deletes and refills AccComparativoPolizas rows for an optional fiscal
 * year and period. Each method opens its own SqlConnection, and no state is shared beyond the view
 * name constant. Filter values travel as Dapper parameters, while database and column names are
 * checked against the sys catalogs or bracket-escaped before they are spliced into SQL.
 * EjecutarAsync is the only writer, and it runs all of its statements on one transaction.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Contabilidad;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

/// <summary>
/// Consultas y escrituras de la pagina "comparativo de polizas": lee la vista
/// vwAccComparativoPolizas y ejecuta el recalculo del comparativo dentro de una transaccion.
/// </summary>
public static class ComparativoDatos
{
    /// <summary>
    /// Spliced inside brackets into every read query, so it must stay a plain object name with no
    /// closing bracket.
    /// </summary>
    public const string VistaComparativo = "vwAccComparativoPolizas";

    // ------------------------------------------------------------------
    // Consultas de solo lectura para la vista.
    // ------------------------------------------------------------------

    public static async Task<ComparativoInfo> InfoAsync(string connectionString)
    {
        // Reports four things: whether the view exists, its row count, how many rows have Cuadrada
        // = 1, and the latest FechaPoliza.
        using var cn = new SqlConnection(connectionString);
        await cn.OpenAsync();
        var tieneVista = await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM sys.views WHERE name = @v",
            new { v = VistaComparativo }) != 0;

        // A missing view yields (false, 0, 0, null) before any query touches it, so no query runs
        // against an unknown object.
        if (!tieneVista)
        {
            return new ComparativoInfo(false, 0, 0, null);
        }

        var total = await cn.ExecuteScalarAsync<int>($"SELECT COUNT(1) FROM [{VistaComparativo}]");
        var cuadradas = await cn.ExecuteScalarAsync<int>(
            $"SELECT COUNT(1) FROM [{VistaComparativo}] WHERE Cuadrada = 1");
        // When total is 0 the MAX query is skipped, and fechaMax stays null, which is what MAX
        // over an empty view would return.
        DateTime? fechaMax = total > 0
            ? await cn.QueryFirstOrDefaultAsync<DateTime?>(
                $"SELECT MAX(FechaPoliza) FROM [{VistaComparativo}]")
            : null;

        return new ComparativoInfo(true, total, cuadradas, fechaMax);
    }

    /// <summary>
    /// Sends one batch with three statements: the filtered page, the filtered row count, and the
    /// latest date over the whole view.
    /// </summary>
    public static async Task<ComparativoPagina> ListarAsync(
        string connectionString,
        DateTime? fechaIni, DateTime? fechaFin, int? ejercicio, int? periodo,
        int? tipo, string? sistorig,
        int offset, int size, string orderBy, string orderDir)
    {
        using var cn = new SqlConnection(connectionString);
        await cn.OpenAsync();

        // Columnas disponibles (por si la vista cambia) y orden whitelisted.
        var columnas = (await cn.QueryAsync<string>(
            "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID(@v)",
            new { v = VistaComparativo })).ToList();

        // OBJECT_ID finds no view, so there are no columns to list, and the caller receives null.
        if (columnas.Count == 0)
        {
            return null!;
        }

        // Starting with 1=1 lets each optional filter be appended with AND, whichever ones are
        // set.
        var where = new StringBuilder(" WHERE 1=1");
        var p = new DynamicParameters();
        if (fechaIni.HasValue)
        {
            where.Append(" AND FechaPoliza >= @fechaIni");
            p.Add("fechaIni", fechaIni.Value);
        }
        if (fechaFin.HasValue)
        {
            where.Append(" AND FechaPoliza <= @fechaFin");
            p.Add("fechaFin", fechaFin.Value);
        }
        if (ejercicio.HasValue)
        {
            where.Append(" AND [Ejercicio] = @ejercicio");
            p.Add("ejercicio", ejercicio.Value);
        }
        if (periodo.HasValue)
        {
            where.Append(" AND [Periodo] = @periodo");
            p.Add("periodo", periodo.Value);
        }
        if (tipo.HasValue)
        {
            where.Append(" AND Tipo = @tipo");
            p.Add("tipo", tipo.Value);
        }
        // sistorig is compared case-insensitively to two known keys, and each key adds fixed SQL
        // text; any other value adds no filter.
        if (!string.IsNullOrWhiteSpace(sistorig))
        {
            var so = sistorig.ToLowerInvariant();
            if (so == "fac")
            {
                where.Append(" AND SistOrig = 'FAC'");
            }
            else if (so == "oficiaprop")
            {
                where.Append(" AND (TieneOficiaPropia = 1 OR SistOrig = 'OfiProp')");
            }
        }

        // When orderBy matches a column it is replaced by the catalog's own spelling, so only real
        // column names reach ORDER BY. Example: "fechapoliza" becomes "FechaPoliza". An unknown or
        // blank value falls back to FechaPoliza.
        var ordenSeguro = !string.IsNullOrWhiteSpace(orderBy)
            && columnas.Any(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase))
            ? columnas.First(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase))
            : (columnas.FirstOrDefault(c => c.Equals("FechaPoliza", StringComparison.OrdinalIgnoreCase)) ?? "1");
        // Any value other than DESC after trimming, including null, sorts ascending.
        var direccion = orderDir?.Trim().ToUpperInvariant() == "DESC" ? "DESC" : "ASC";

        // OFFSET/FETCH relies on the ORDER BY above. With offset 40 and size 20, rows 41 to 60 of
        // the filtered, sorted set come back.
        p.Add("offset", offset);
        p.Add("size", size);

        // The count reuses the same WHERE text and parameters, so it always matches the page's
        // filter. The MAX date ignores the filters.
        var sql = $@"SELECT * FROM [{VistaComparativo}]{where}
ORDER BY [{ordenSeguro}] {direccion}
OFFSET @offset ROWS FETCH NEXT @size ROWS ONLY;

SELECT COUNT(1) FROM [{VistaComparativo}]{where};
SELECT MAX(FechaPoliza) FROM [{VistaComparativo}];";

        // The result sets must be read in the same order as the statements in the batch.
        using var reader = await cn.QueryMultipleAsync(sql, p);
        var filas = (await reader.ReadAsync<dynamic>()).ToList();
        var total = await reader.ReadSingleAsync<int>();
        var fechaMax = await reader.ReadSingleAsync<dynamic>();

        return new ComparativoPagina(columnas, filas, total, fechaMax, ordenSeguro, direccion);
    }

    /// <summary>
    /// Returns the first row of empresaDatosGenerales. It returns (null, null) when the table is
    /// empty or when any exception occurs, connection errors included.
    /// </summary>
    public static async Task<(string? Rfc, string? Razon)> EmpresaComercialAsync(string connectionString)
    {
        try
        {
            using var cn = new SqlConnection(connectionString);
            var row = await cn.QueryFirstOrDefaultAsync<EmpresaFila>(
                "SELECT TOP 1 Rfc, Razon FROM empresaDatosGenerales");
            return row is null ? (null, null) : (row.Rfc, row.Razon);
        }
        catch
        {
            return (null, null);
        }
    }

    /// <summary>
    /// Returns null when no database named ctDb exists. It returns an all-null record when the
    /// AccContaPropia table is absent or empty, or when a query throws.
    /// </summary>
    public static async Task<ContabilidadPropia> ContabilidadPropiaAsync(string connectionString, string ctDb)
    {
        using var cn = new SqlConnection(connectionString);
        // The connection is not opened explicitly, so Dapper opens and closes it around each call.
        var tieneBase = await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM sys.databases WHERE name = @n", new { n = ctDb }) == 1;
        if (!tieneBase)
        {
            return null!;
        }

        try
        {
            // Doubling ] keeps the name inside its brackets when it is spliced into the three-part
            // names below.
            var dbSeguro = ctDb.Replace("]", "]]");
            var tieneTabla = await cn.ExecuteScalarAsync<int>(
                $"SELECT COUNT(1) FROM [{dbSeguro}].sys.tables WHERE name = 'AccContaPropia'") == 1;
            if (!tieneTabla)
            {
                return new ContabilidadPropia(null, null, null);
            }
            // GuidRepresentante is aliased to Guid so that it maps onto EmpresaFila.Guid.
            var fila = await cn.QueryFirstOrDefaultAsync<EmpresaFila>(
                $"SELECT TOP 1 Rfc, Razon, GuidRepresentante AS Guid FROM [{dbSeguro}]..AccContaPropia");
            return fila is null
                ? new ContabilidadPropia(null, null, null)
                : new ContabilidadPropia(fila.Rfc, fila.Razon, fila.Guid);
        }
        catch
        {
            return new ContabilidadPropia(null, null, null);
        }
    }

    // ------------------------------------------------------------------
    // Ejecucion pesada: SP_AccComparativoPolizas.
    // ------------------------------------------------------------------

    public static async Task<ComparativoEjecucion> EjecutarAsync(
        string connectionString, string dbContab, int? ejercicio, int? periodo)
    {
        // Missing prerequisites return a status value instead of throwing. On success, the three
        // counts are the rows affected by the procedure and by each of the two inserts.
        using var cn = new SqlConnection(connectionString);
        await cn.OpenAsync();

        var tieneCompDb = await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM sys.databases WHERE name = @n", new { n = dbContab }) != 0;
        if (!tieneCompDb)
        {
            return new ComparativoEjecucion(ComparativoEjecucionEstado.BaseNoAccesible, 0, 0, 0);
        }

        var dbSeguro = dbContab.Replace("]", "]]");
        var tieneAcc = await cn.ExecuteScalarAsync<int>(
            $"SELECT COUNT(1) FROM [{dbSeguro}].sys.tables WHERE name = 'AccContabilidad'") != 0;
        if (!tieneAcc)
        {
            return new ComparativoEjecucion(ComparativoEjecucionEstado.NoEsContabilidad, 0, 0, 0);
        }

        // One fragment filters both deletes and both inserts, so the rebuilt rows cover the same
        // year and period that were removed. With neither value given it stays empty, and the
        // whole table is rebuilt.
        var where = "";
        var p = new DynamicParameters();
        if (ejercicio.HasValue)
        {
            where += " AND [Ejercicio] = @ejercicio";
            p.Add("ejercicio", ejercicio.Value);
        }
        if (periodo.HasValue)
        {
            where += " AND [Periodo] = @periodo";
            p.Add("periodo", periodo.Value);
        }

        // Every statement below receives tx. Dapper needs the transaction passed on each call
        // while one is open on the connection.
        using var tx = await cn.BeginTransactionAsync();
        try
        {
            await cn.ExecuteAsync(
                "DELETE FROM OficiaPropia.Control WHERE NomTabla = 'AccComparativoPolizas'" + where, p, tx);

            await cn.ExecuteAsync(
                "DELETE FROM AccComparativoPolizas WHERE 1=1" + where, p, tx);

            var totalSp = await cn.ExecuteAsync(
                $"[{dbSeguro}]..SP_AccComparativoPolizas",
                p, tx, commandType: CommandType.StoredProcedure);

            // The inserts read through alias v, so the column names are qualified with it.
            var whereOficial = where.Replace("[Ejercicio]", "v.[Ejercicio]").Replace("[Periodo]", "v.[Periodo]");
            var totalOfi = await cn.ExecuteAsync(
                $"INSERT INTO AccComparativoPolizas (FechaPoliza, DebeEnlace, HaberEnlace, DebePropia, HaberPropia, DifDebe, DifHaber, Cuadrada, SistOrig, TieneOficiaPropia, Ejercicio, Periodo, Tipo, Poliza, Consecutivo, GuidOficiaPropiaRef) " +
                $"SELECT FechaPoliza, DebeEnlace, HaberEnlace, DebePropia, HaberPropia, DifDebe, DifHaber, Cuadrada, SistOrig, TieneOficiaPropia, Ejercicio, Periodo, Tipo, Poliza, Consecutivo, GuidOficiaPropiaRef FROM vw_ComparativoPolizas_Oficial v WHERE 1=1 {whereOficial};",
                p, tx);

            var whereDesfasados = where.Replace("[Ejercicio]", "v.[Ejercicio]").Replace("[Periodo]", "v.[Periodo]");
            var totalDesfasados = await cn.ExecuteAsync(
                $"INSERT INTO AccComparativoPolizas (FechaPoliza, DebeEnlace, HaberEnlace, DebePropia, HaberPropia, DifDebe, DifHaber, Cuadrada, SistOrig, TieneOficiaPropia, Ejercicio, Periodo, Tipo, Poliza, Consecutivo, GuidOficiaPropiaRef) " +
                $"SELECT FechaPoliza, DebeEnlace, HaberEnlace, DebePropia, HaberPropia, DifDebe, DifHaber, Cuadrada, SistOrig, TieneOficiaPropia, Ejercicio, Periodo, Tipo, Poliza, Consecutivo, GuidOficiaPropiaRef FROM vw_ComparativoPolizas_Desfasados v WHERE 1=1 {whereDesfasados};",
                p, tx);

            await tx.CommitAsync();
            return new ComparativoEjecucion(ComparativoEjecucionEstado.Ok, totalSp, totalOfi, totalDesfasados);
        }
        catch (Exception)
        {
            // Rolling back restores the deleted rows, and the original exception is then rethrown
            // to the caller.
            await tx.RollbackAsync();
            throw;
        }
    }

    /// <summary>
    /// Row shape shared by both company lookups. Only the AccContaPropia query fills Guid.
    /// </summary>
    private sealed class EmpresaFila
    {
        public string? Rfc { get; set; }
        public string? Razon { get; set; }
        public string? Guid { get; set; }
    }
}
