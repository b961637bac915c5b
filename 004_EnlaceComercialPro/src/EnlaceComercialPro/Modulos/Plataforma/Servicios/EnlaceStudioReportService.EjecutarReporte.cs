/*
 * Loads a report's stored definition and runs report SQL against the company database through
 * Dapper and SqlClient. ObtenerReporteAsync reads the report row by appKey, then its parameters
 * and columns over the same connection, and returns them as one anonymous object.
 * EjecutarReporteAsync checks the statement with Validar, opens its own connection, binds each
 * declared parameter from the caller's arguments or its default, and copies rows into a
 * ResultadoReporte up to a row cap. A rejection, a successful run and a caught failure each write
 * one RegistrarEjecucionAsync entry.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Ejecuta las consultas SQL de los reportes definidos en la BD de empresa, con
/// validacion previa de la sentencia, maximo de filas y timeout acotado.
/// Cada ejecucion se registra.
/// </summary>
public partial class EnlaceStudioReportService
{
    /// <summary>
    /// Devuelve la definicion del reporte de appKey (sentencia, parametros y columnas),
    /// o null si no existe.
    /// </summary>
    public async Task<object?> ObtenerReporteAsync(string appKey)
    {
        using var con = new SqlConnection(ObtenerCadenaConexion());

        // The parameter and column queries below need rep.ReportId, so this lookup must succeed
        // first.
        var rep = await con.QueryFirstOrDefaultAsync<ReporteRow>(
            "SELECT ReportId, Nombre, DBConnectionIndex, Framework, SourceText, TimeoutMs, MaxRows " +
            "FROM dbo.EnlAC_ReportesEN WHERE AppKey = @appKey",
            new { appKey });
        if (rep == null) return null; // No encontrado -> 404 en la API

        // descripcion is the Nombre of the report row for the same appKey, and it is
        // null when there is none.
        var descripcion = await con.QueryFirstOrDefaultAsync<string>(
            "SELECT TOP 1 Nombre FROM dbo.EnlAC_ReportesEN WHERE AppKey = @appKey",
            new { appKey });

        // Parameters come sorted by name and columns by ColumnOrder, so callers get a stable
        // order.
        var pars = (await con.QueryAsync<Parametro>(
            "SELECT ParameterName AS Nombre, DataType, DefaultValue, PromptText " +
            "FROM dbo.EnlAC_ReportesPar WHERE ReportId = @id ORDER BY ParameterName",
            new { id = rep.ReportId })).ToList();

        var cols = (await con.QueryAsync<Columna>(
            "SELECT FieldName, Caption FROM dbo.EnlAC_ReportesCol WHERE ReportId = @id ORDER BY ColumnOrder",
            new { id = rep.ReportId })).ToList();

        return new
        {
            appKey,
            rep.Nombre,
            descripcion,
            rep.SourceText,
            rep.TimeoutMs,
            rep.MaxRows,
            parametros = pars,
            columnas = cols
        };
    }

    /// <summary>
    /// Valida y ejecuta la sentencia con los argumentos por nombre dados. Devuelve las
    /// columnas y filas, o un Mensaje con la recomendacion si la sentencia fue rechazada.
    /// </summary>
    public async Task<ResultadoReporte> EjecutarReporteAsync(
        string sourceText, int? userId, int maxRows, int timeoutMs,
        System.Collections.Generic.List<Parametro>? pars, IDictionary<string, string> args)
    {
        var (ok, recomendacion) = Validar(sourceText);
        if (!ok)
        {
            // A rejected statement is logged with state 3 and zero rows and never reaches the
            // database.
            await RegistrarEjecucionAsync(null, userId, 0, false, 3, "Bloqueado: " + recomendacion, sourceText);
            return ResultadoRechazado(recomendacion);
        }

        var res = new ResultadoReporte { Nombre = "EnlaceStudio", Validado = true };

        // A maxRows of zero or less becomes 1000, and anything above 1,000,000 is capped there;
        // for example, 5,000,000 gives 1,000,000.
        int maxRowsEf = maxRows <= 0 ? 1000 : Math.Min(maxRows, 1_000_000);
        timeoutMs = ParseTimeoutMs(timeoutMs);

        // El resultado se registra igual aunque falle la validacion interna o el motor SQL.
        var runState = 4; string? runMensaje = null;
        try
        {
            using var con = await AbrirConexionAsync();
            using var cmd = new SqlCommand(sourceText, con);
            // CommandTimeout is in whole seconds, so 2500 ms gives 2 s, and 500 ms would give 0,
            // which Math.Max raises to 1.
            cmd.CommandTimeout = Math.Max(1, timeoutMs / 1000);

            foreach (var par in pars ?? new System.Collections.Generic.List<Parametro>())
            {
                if (!string.IsNullOrWhiteSpace(par.Nombre))
                {
                    // Names are bound with a leading "@", but args is looked up without it, so
                    // "@desde" and "desde" both read args["desde"].
                    var nom = par.Nombre.StartsWith("@") ? par.Nombre : "@" + par.Nombre;
                    args.TryGetValue(nom.TrimStart('@'), out var val);
                    // A missing argument falls back to DefaultValue, and a DataType of 0 is passed
                    // on as 5.
                    if (val == null) val = par.DefaultValue;
                    cmd.Parameters.Add(new SqlParameter(nom, WindowsAdoNetProvider(par.DataType == 0 ? (byte)5 : par.DataType, val)));
                }
            }

            // SequentialAccess requires reading columns in ordinal order, which the inner loop
            // keeps by going from index 0 upward.
            using var rd = await cmd.ExecuteReaderAsync(System.Data.CommandBehavior.SequentialAccess);

            var names = Enumerable.Range(0, rd.FieldCount).Select(rd.GetName).ToList();
            res.Columns = names.Select(n => new Columna { FieldName = n, Caption = n }).ToList();

            while (await rd.ReadAsync())
            {
                // The check runs after a row is read, so reaching the cap means at least one more
                // row existed and the result is marked as truncated.
                if (res.RowCount >= maxRowsEf)
                {
                    res.Truncated = true;
                    // Cancel stops the server from sending further rows, and any error it throws
                    // is ignored so the rows already read are kept.
                    try { cmd.Cancel(); } catch { }
                    break;
                }
                var fila = new System.Collections.Generic.Dictionary<string, object?>(names.Count);
                // If two columns share a name, the later one overwrites the earlier value in the
                // row dictionary.
                for (int i = 0; i < names.Count; i++)
                    fila[names[i]] = await ColValueWindowsAsync(rd, i);
                res.Rows.Add(fila);
                res.RowCount++;
            }
        }
        catch (ValidacionFallida)
        {
            // Handled failures set state 2, so the log below still runs with whatever rows were
            // gathered before the error.
            runState = 2; runMensaje = "Validacion fallida";
            res.Mensaje = "El reporte fue bloqueado por validacion interna";
            _logger.LogWarning("El reporte fue bloqueado por validacion");
        }
        catch (SqlException ex)
        {
            // The full SQL error goes only to the run log and the logger, while the caller gets
            // the text from MensajeSqlUsuario.
            runState = 2; runMensaje = $"SQL Error {ex.Number}: {ex.Message}";
            res.Mensaje = MensajeSqlUsuario(ex);
            _logger.LogWarning(ex, "El reporte fallo con el error SQL {Numero}", ex.Number);
        }

        await RegistrarEjecucionAsync(null, userId, res.RowCount, res.Truncated, runState, runMensaje, sourceText);
        return res;
    }
}
