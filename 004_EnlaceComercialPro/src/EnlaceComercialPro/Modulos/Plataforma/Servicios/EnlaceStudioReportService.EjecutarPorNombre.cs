/*
 * Runs a saved report source looked up by key: it revalidates the SQL text, binds each declared
 * parameter from the caller's arguments or defaults, streams rows into dictionaries up to a row
 * cap, and logs every run with a status code. It also counts catalog coverage over the visible
 * catalog entries. It also checks whether a name exists in the report table.
 */
using System.Diagnostics;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Ejecutor de reportes/graficos de Enlace Studio: el SQL guardado se revalida antes de ejecutarse.
/// Todo dato del usuario (filtros) viaja por parametros SQL — nunca concatenacion.
/// </summary>
public partial class EnlaceStudioReportService
{
    /// <summary>Resumen de la cobertura del catalogo: fuentes con descripcion propia,
    /// habilitadas sin descripcion y marcadas destacadas.</summary>
    public async Task<EstadoCatalogo> ObtenerEstado()
    {
        var visibles = await ObtenerCatalogo(false);
        // Faltantes counts only enabled entries with a blank description, so a disabled entry with
        // no description counts in neither ConDescripcion nor Faltantes.
        return new EstadoCatalogo
        {
            Total = visibles.Count,
            ConDescripcion = visibles.Count(c => !string.IsNullOrWhiteSpace(c.Descripcion)),
            Faltantes = visibles.Count(c => string.IsNullOrWhiteSpace(c.Descripcion) && c.Habilitado),
            Destacados = visibles.Count(c => c.Destacado),
        };
    }

    // Ejecuta una fuente por su NOMBRE (clave estable, identica en dev y en cliente)
    // con parametros validados contra el contrato de la fuente.
    // Siempre registra la ejecucion.
    public async Task<ResultadoReporte> EjecutarPorNombre(string appKey, int? userId, IDictionary<string, string?> args)
    {
        var fuente = await ResolverFuente(appKey);
        if (fuente == null)
            return ResultadoReporte.Llamado("Reporte '" + appKey + "' no encontrado o no habilitado.");

        // Re-validar SIEMPRE: el texto pudo cambiar fuera de esta ruta o el catalogo quedo stale.
        var (valido, mensajeValidacion) = Validar(fuente.SourceText);
        if (!valido)
        {
            // A failed validation is logged with status 3, zero rows and the source text, and no
            // SQL is sent to the server.
            await RegistrarLog(fuente.ReportId, userId, 0, false, 3, mensajeValidacion, fuente.SourceText);
            return ResultadoReporte.Llamado(mensajeValidacion);
        }

        var maxRows = MaximoFilasConfigurado(fuente.MaxRows);
        var timeoutMs = TimeoutConfigurado(fuente.TimeoutMs);
        var salida = new ResultadoReporte { Nombre = fuente.Nombre, Columns = fuente.Columns, Validado = true };
        var sw = Stopwatch.StartNew();
        var statusE = 1;
        string? mensajeLog = null;

        try
        {
            using var cn = await AbrirConexionAlmacenAsync();
            // CommandTimeout is in seconds and never below 1: 2500 ms gives 2 s, and 400 ms gives
            // 0, raised to 1.
            using var cmd = new SqlCommand(fuente.SourceText, cn) { CommandTimeout = Math.Max(1, timeoutMs / 1000) };
            foreach (var p in fuente.Params)
            {
                // Declared names carry '@' but argument keys do not, so "@desde" is looked up as
                // "desde"; a missing or null value falls back to DefaultValue.
                args.TryGetValue(p.Nombre.TrimStart('@'), out var val2);
                val2 ??= p.DefaultValue;
                cmd.Parameters.Add(new SqlParameter(p.Nombre, ConvertirArgumento(p.DataType, val2)));
            }
            // SequentialAccess requires columns to be read in increasing index order, which the
            // inner loop keeps by reading i from 0 upward.
            using var dr = await cmd.ExecuteReaderAsync(System.Data.CommandBehavior.SequentialAccess);
            var nombres = Enumerable.Range(0, dr.FieldCount).Select(dr.GetName).ToList();
            while (await dr.ReadAsync())
            {
                // The cap is checked after a successful read, so with maxRows 100 only a 101st row
                // sets Truncated; exactly 100 rows leave it false. Cancel stops the remaining
                // rows, and any error from it is ignored.
                if (salida.RowCount >= maxRows)
                {
                    salida.Truncated = true;
                    try { cmd.Cancel(); } catch { }
                    break;
                }
                var row = new Dictionary<string, object?>(nombres.Count);
                for (var i = 0; i < nombres.Count; i++) row[nombres[i]] = await LeerCelda(dr, i);
                salida.Rows.Add(row);
                salida.RowCount++;
            }
        }
        catch (EjecucionReporteException)
        {
            // Status 2 marks an interrupted or failed run; statusE stays 1 when no exception is
            // caught.
            statusE = 2;
            mensajeLog = "Ejecucion del reporte interrumpida.";
            salida.Mensaje = "Timeout o error de SQL al ejecutar el reporte.";
            _logger.LogWarning("EnlaceStudioReporte ejecucion interrumpida [{AppKey}]", appKey);
        }
        catch (SqlException ex)
        {
            statusE = 2;
            mensajeLog = $"SqlException {ex.Number}: {ex.Message}";
            salida.Mensaje = MensajeErrorSql(ex);
            _logger.LogError(ex, "EnlaceStudioReporte ejecucion [{AppKey}] SqlException {Number}", appKey, ex.Number);
        }
        // Duration and the log entry are recorded after a success or either handled exception,
        // including any rows read before the failure.
        sw.Stop();
        salida.DurationMs = (int)sw.ElapsedMilliseconds;
        await RegistrarLog(fuente.ReportId, userId, salida.RowCount, salida.Truncated, statusE, mensajeLog, fuente.SourceText);
        return salida;
    }

    public async Task<bool> ReportePublicadoEnCatalogo(string appKey)
    {
        using var cn = new SqlConnection(CadenaConexionSistema());
        // Matches on Nombre only, without checking whether the entry is enabled.
        return await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM EnlaceStudioReporte WHERE Nombre = @k",
            new { k = appKey }) > 0;
    }
}
