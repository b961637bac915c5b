/*
 * Runs a hosted loop that, each cycle, visits every company database: it first stores face
 * features for staff reference photos, then judges pending kiosk attendance photos against them.
 * ExecuteAsync opens a scope per cycle and calls EvaluarEmpresaAsync for each company. That method
 * checks the schema, calls ActualizarRasgosAsync, reads per-company settings from
 * App.AjusteEmpresa and writes a decision, similarity and note on each pending row. The compare
 * step reads the Plat.Personal.Rasgos values that the refresh step writes, so the refresh runs
 * first on the same connection.
 */
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

// Recorre las empresas y, contra el rostro registrado del personal, analiza las fotos
// de kiosco aun sin evaluar: guarda la similitud y la decision.
public sealed class AsistenciaRostroService : BackgroundService
{
    /// <summary>
    /// Root provider kept only to create a fresh scope each cycle.
    /// </summary>
    private readonly IServiceProvider _servicios;
    private readonly RostroServicio _rostro;
    private readonly IConfiguration _config;
    private readonly ILogger<AsistenciaRostroService> _log;

    public AsistenciaRostroService(
        IServiceProvider sp,
        RostroServicio rostro,
        IConfiguration config,
        ILogger<AsistenciaRostroService> log)
    {
        _servicios = sp;
        _rostro = rostro;
        _config = config;
        _log = log;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        try
        {
            // Waits one minute before the first cycle; a stop request during this wait ends the
            // service without running any cycle.
            await Task.Delay(TimeSpan.FromSeconds(60), ct);
        }
        catch (OperationCanceledException)
        {
            return;
        }

        while (!ct.IsCancellationRequested)
        {
            try
            {
                // PersonalBases se resuelve por Scoped y este servicio vive en el root
                // provider: hay que abrir un scope explicito por vuelta.
                using var scope = _servicios.CreateScope();
                var bases = scope.ServiceProvider.GetRequiredService<PersonalBases>();
                foreach (var (empresa, conn) in bases.ConPersonal())
                {
                    if (ct.IsCancellationRequested)
                    {
                        break;
                    }

                    try
                    {
                        // A failure in one company is logged here and the loop moves on to the
                        // next company, so one broken database does not block the others.
                        await EvaluarEmpresaAsync(empresa, conn, ct);
                    }
                    catch (Exception ex)
                    {
                        _log.LogError(ex, "Evaluacion de rostro salida de empresa empresaId={EmpresaId}", empresa);
                    }
                }
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Evaluacion de rostro vuelta");
            }

            try
            {
                // Thirty-second pause between cycles, counted from the end of the previous cycle
                // rather than its start.
                await Task.Delay(TimeSpan.FromSeconds(30), ct);
            }
            catch (OperationCanceledException)
            {
                return;
            }
        }
    }

    /// <summary>
    /// Parses the similarity threshold with invariant culture and accepts it only inside 0.30–0.90,
    /// otherwise 0.55: "0.7" gives 0.7, "0.95" and null give 0.55, and "0,7" fails to parse because
    /// a comma is not a decimal point there, so it also gives 0.55.
    /// </summary>
    public static double Umbral(string? valor)
    {
        if (double.TryParse(valor, NumberStyles.Float, CultureInfo.InvariantCulture, out double v)
            && v >= 0.30 && v <= 0.90)
        {
            return v;
        }

        return 0.55;
    }

    private async Task ActualizarRasgosAsync(SqlConnection db, string empresa, CancellationToken ct)
    {
        string? version = await db.QuerySingleOrDefaultAsync<string?>(
            "SELECT Valor FROM App.AjusteEmpresa WHERE Modulo = 'rostro' AND Clave = 'rostro.version'", commandTimeout: 30);
        // The stored version equal to the marker means a full pass already finished, so features
        // are not recomputed every cycle.
        if (version == "0,55")
        {
            return;
        }

        if (!RostroServicio.ModelosPresentes)
        {
            return;
        }

        // The trailing separator makes the prefix check below reject sibling folders that share
        // the name's start, such as a resolved path under "fotos2" when the root is "fotos".
        string raiz = AsistenciaCalculo.RaizFotos(_config, empresa) + Path.DirectorySeparatorChar;
        List<(int PersonalId, string? Ruta)> personal = (await db.QueryAsync<(int PersonalId, string? Ruta)>(
            "SELECT PersonalId, FotoReferencia FROM Plat.Personal WHERE FotoReferencia IS NOT NULL;"
        )).ToList();
        int procesados = 0, omitidos = 0;
        foreach ((int personalId, string? ruta) in personal)
        {
            if (ct.IsCancellationRequested)
            {
                return;
            }

            // La foto no puede salirse de su carpeta por un dato que no esta a nuestro cargo.
            string path = string.IsNullOrWhiteSpace(ruta) ? "" : Path.GetFullPath(Path.Combine(raiz, ruta));
            if (path.Length == 0 || !path.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) || !File.Exists(path))
            {
                omitidos++;
                continue;
            }

            // An analysis error stops the whole pass before the marker is written, so the next
            // cycle retries every photo.
            RostroServicio.Analisis analisis = await _rostro.AnalizarAsync(await File.ReadAllBytesAsync(path, ct), ct, false);
            if (analisis.Error != null)
            {
                return;
            }

            if (analisis.Rasgos == null)
            {
                omitidos++;
                continue;
            }

            await db.ExecuteAsync(
                "UPDATE Plat.Personal SET Rasgos = @rasgos WHERE PersonalId = @id;",
                new { rasgos = RostroServicio.Serializar(analisis.Rasgos), id = personalId });
            procesados++;
        }

        // Stamped even when some photos were skipped, so those are not retried until the stored
        // version changes.
        await db.ExecuteAsync(
            "UPDATE App.AjusteEmpresa SET Valor = @v WHERE Modulo = 'rostro' AND Clave = 'rostro.version';",
            new { v = "0,55" });
        if (personal.Count > 0)
        {
            _log.LogInformation(
                "Rasgos de rostro empresaId={EmpresaId} version={Version} procesados={Procesados}/{Total} omitidos={Omitidos}",
                empresa, "0,55", procesados, personal.Count, omitidos);
        }
    }

    /// <summary>
    /// Returns how many attendance rows received a decision in this call, or 0 when the feature
    /// column is absent, evaluation is off or nothing is pending.
    /// </summary>
    internal async Task<int> EvaluarEmpresaAsync(string empresa, string conn, CancellationToken ct)
    {
        // Dapper opens and closes this closed connection around each call; the using disposes it
        // when the company is done.
        using var db = new SqlConnection(conn);
        int? instalado = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('Plat.Personal', 'Rasgos') IS NULL THEN 0 ELSE 1 END;");
        if (instalado != 1)
        {
            return 0;
        }

        // Runs before the active check, so features are kept current even while evaluation is
        // switched off.
        await ActualizarRasgosAsync(db, empresa, ct);

        string? activo = await db.QuerySingleOrDefaultAsync<string?>(
            "SELECT Valor FROM App.AjusteEmpresa WHERE Modulo = 'rostro' AND Clave = 'rostro.activo'", commandTimeout: 30);
        // Only the exact value "0" disables evaluation; a missing setting leaves it on.
        if (activo == "0")
        {
            return 0;
        }

        double umbral = Umbral(await db.QuerySingleOrDefaultAsync<string?>(
            "SELECT Valor FROM App.AjusteEmpresa WHERE Modulo = 'rostro' AND Clave = 'rostro.umbral'", commandTimeout: 30));
        // If the start date is missing or unparseable, only rows registered from today on are
        // considered.
        DateTime desde = DateTime.TryParse(await db.QuerySingleOrDefaultAsync<string?>(
            "SELECT Valor FROM App.AjusteEmpresa WHERE Modulo = 'rostro' AND Clave = 'rostro.desde'", commandTimeout: 30), CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d) ? d : DateTime.Today;

        // Rows already carrying a similarity or decision are excluded, and every row processed
        // below gets a decision, so each photo is judged once; newest rows come first, so a stop
        // mid-way leaves the oldest pending.
        List<(long AsistenciaId, int PersonalCodigo, string Ruta, byte[]? Rasgos)> pendientes = (await db.QueryAsync<(long AsistenciaId, int PersonalCodigo, string Ruta, byte[]? Rasgos)>(
            "SELECT a.AsistenciaId, p.PersonalCodigo, a.FotoRutaRelativa, p.Rasgos" +
            " FROM Asis.Asistencia AS a" +
            " INNER JOIN Plat.Personal AS p ON p.PersonalCodigo = a.PersonalCodigo" +
            " WHERE a.FotoRutaRelativa IS NOT NULL AND a.FotoParecido IS NULL AND a.FotoDecision IS NULL" +
            " AND a.FechaRegistro >= @desde" +
            " ORDER BY a.AsistenciaId DESC;",
            new { desde }
        )).ToList();
        if (pendientes.Count == 0)
        {
            return 0;
        }

        string raiz = AsistenciaCalculo.RaizFotos(_config, empresa) + Path.DirectorySeparatorChar;
        int evaluadas = 0;
        foreach ((long asistenciaId, int personalCodigo, string ruta, byte[]? rasgos) in pendientes)
        {
            if (ct.IsCancellationRequested)
            {
                break;
            }

            double? parecido = null;
            string? detalle = null;
            string decision;
            if (rasgos == null)
            {
                // Sin rostro registrado no hay nada con que comparar.
                decision = "sin_registro";
            }
            else
            {
                // La foto no puede salirse de su carpeta por un dato que no esta a nuestro cargo.
                string path = Path.GetFullPath(Path.Combine(raiz, ruta));
                // A path outside the folder or a missing file is recorded as an error with no
                // similarity or note.
                if (!path.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) || !File.Exists(path))
                {
                    decision = "error";
                }
                else
                {
                    RostroServicio.Analisis analisis = await _rostro.AnalizarAsync(await File.ReadAllBytesAsync(path, ct), ct, false);
                    if (analisis.Error != null)
                    {
                        // Unlike the refresh pass, an analysis error here marks only this row and
                        // the loop continues.
                        decision = "error";
                    }
                    else if (analisis.Rasgos == null)
                    {
                        decision = "sin_rostro";
                        detalle = "No se detecto un rostro en la foto";
                    }
                    else
                    {
                        // Rounding happens before the comparison: a raw 0.5496 becomes 0.550 and
                        // so meets a 0.55 threshold.
                        parecido = Math.Round(RostroServicio.Similitud(analisis.Rasgos, RostroServicio.Deserializar(rasgos)), 3);
                        if (parecido >= umbral)
                        {
                            decision = "coincide";
                        }
                        else
                        {
                            decision = "no_coincide";
                            detalle = $"Parecido {parecido:F3} bajo el umbral";
                        }
                    }
                }
            }

            // Written for every outcome, including "sin_registro" and "error", which takes the row
            // out of the pending query for good.
            await db.ExecuteAsync(
                "UPDATE Asis.Asistencia SET FotoDecision = @r, FotoParecido = @s, FotoDetalle = @m" +
                " WHERE AsistenciaId = @id;", new { r = decision, s = parecido, m = detalle, id = asistenciaId });
            evaluadas++;
            // Only mismatches and faceless photos are logged, one line per row.
            if (decision == "no_coincide" || decision == "sin_rostro")
            {
                _log.LogInformation("Evaluacion de rostro empresaId={EmpresaId} idasistencia={IdAsistencia} decision={Decision}", empresa, asistenciaId, decision);
            }
        }

        return evaluadas;
    }
}
