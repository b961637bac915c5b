/*
 * Runs the IDSE batch cut. It first reads the highest IdPeriodo in IdseConfig as a baseline. It
 * then downloads batches up to three times, saving each download to the tray and re-reading the
 * maximum to see whether new batches arrived. When the count of new batches is positive, it
 * reconciles the tray and cross-checks against SUA if a path is set, appending the findings to the
 * message. It ends by storing the attempt time and an audit entry, and returns success, message,
 * new count and pending count.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// El corte de IDSE: una corrida = descargar los lotes + persistir en la BANDEJA.
/// Reintenta si queda algún lote incompleto y aparece movimiento nuevo a mitad de camino.
/// </summary>
public static class IdseLotesTareas
{
    /// <summary>
    /// This is the config key under which each run's attempt time is stored. It is internal, so it
    /// is readable within the assembly.
    /// </summary>
    internal const string ConfigClaveUltimoIntento = "IDSE_LOTES_ULTIMO_INTENTO";
    public static async Task<(bool ExitoTotal, string Mensaje, int Bandeja, int Ajustadas)> DescargarYGuardarAsync(
        string connectionString, string rutaDocumentos, string slugEmpresa,
        string usuario, string origen, ILogger log, CancellationToken ct)
    {
        int antes;
        // ISNULL makes an empty IdseConfig count as 0, so the baseline is never null.
        using (var conn = new SqlConnection(connectionString))
            antes = await conn.ExecuteScalarAsync<int>(
                "SELECT ISNULL(MAX(IdPeriodo),0) FROM IdseConfig");

        bool exitoTotal = false;
        string resumen = null;
        int tope = 0;
        int ajustadas = 0;
        // This tracks the latest maximum seen, so each attempt is compared against the previous
        // attempt rather than against the baseline.
        int ultimoResultado = antes;

        // Hasta 3 intentos: si quedó algún lote incompleto y entró movimiento nuevo,
        // espera un poco y vuelve a descargar.
        for (int intento = 0; intento < 3 && !ct.IsCancellationRequested; intento++)
        {
            // Attempts two and three wait three seconds first. Task.Delay throws if ct is
            // cancelled, which ends the loop with an exception.
            if (intento > 0) await Task.Delay(TimeSpan.FromSeconds(3), ct);

            var d = await IdseTareas.DescargarLotesIdseAsync(connectionString, log, 8, ct);

            if (!d.Exito)
            {
                // Only a failure on the first attempt marks the run as failed. A later failure
                // breaks the loop but keeps the success, tope and counts from the earlier attempt.
                if (intento == 0) { exitoTotal = false; resumen = d.Mensaje; }   // falló antes de enviar → sin cambios
                break;
            }

            exitoTotal = true;
            // Each successful attempt overwrites tope and ajustadas, so the last successful
            // attempt wins. tope is compared with the IdPeriodo maximum further down.
            tope = d.Item4;
            ajustadas = d.Item5;

            // Bandeja: lo descargado se guarda para el operador.
            if (d.Lotes.Count > 0)
                await IdseTareas.GuardarLotesIdseAsync(connectionString, rutaDocumentos,
                    slugEmpresa, d.Lotes, usuario);

            int ahora;
            using (var conn = new SqlConnection(connectionString))
                ahora = await conn.ExecuteScalarAsync<int>(
                    "SELECT ISNULL(MAX(IdPeriodo),0) FROM IdseConfig");
            // This compares against the previous attempt's maximum. If the maximum did not rise,
            // the loop stops even while some batch is still incomplete.
            bool avanzo = ahora > ultimoResultado;
            ultimoResultado = ahora;

            // Sin lotes incompletos o sin movimiento nuevo: nada más que recoger.
            if (!d.Lotes.Exists(l => l.Pdf == null || string.IsNullOrEmpty(l.Csv)) || !avanzo) break;
        }

        int nuevos = ultimoResultado - antes;
        // Worked example: a baseline of 10, a final maximum of 13 and a tope of 15 give 3 new and
        // 2 pending. A tope at or below the maximum clamps pending to 0.
        int pendientes = Math.Max(0, tope - ultimoResultado);

        string mensaje;
        if (exitoTotal)
        {
            if (nuevos != 0)
                mensaje = $"{nuevos} lote(s) nuevo(s) en la bandeja"
                    + (pendientes <= 0 ? "." : $"; faltan {pendientes} por descargar.");
            else if (pendientes <= 0)
                mensaje = $"Sin lotes nuevos (último: {tope}).";
            else
                mensaje = $"Sin lotes nuevos; faltan {pendientes} por descargar.";
        }
        else
        {
            mensaje = "Error: " + resumen;
        }
        // The fourth returned value becomes the pending count, replacing the Item5 taken from the
        // download.
        ajustadas = pendientes;

        // These steps run only when the count of new batches is positive. Each has its own try, so
        // a failed reconciliation still lets the SUA cross-check run.
        if (nuevos > 0)
        {
            try
            {
                var (altas, bajas) = await IdseTareas.ConciliarBandejaIdseAsync(connectionString);
                if (altas + bajas > 0)
                    mensaje += $" Conciliación: {altas} alta(s), {bajas} baja(s).";
            }
            catch (Exception ex)
            {
                log.LogWarning(ex, "[IdseLotesTareas] No se pudo conciliar la bandeja IDSE");
            }

            try
            {
                using var conn = new SqlConnection(connectionString);
                var rutaSua = await IdseTareas.LeerRutaSuaAsync(conn);
                // An empty SUA path skips the cross-check entirely.
                if (rutaSua.Length > 0)
                {
                    // This call gets a default token, so ct does not cancel the cross-check.
                    var (ok, _, cruce, _) = await IdseTareas.CruzarSuaAsync(connectionString, log, usuario, default);
                    if (ok && cruce != null)
                    {
                        mensaje += cruce.Limpio
                            ? " Cruce SUA sin diferencias."
                            : $" Cruce SUA: {cruce.SinPresentar.Count} sin presentar, {cruce.SoloImss.Count} solo en IMSS, {cruce.Rechazados.Count(x => !x.Resuelto)} rechazado(s) sin resolver.";
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogWarning(ex, "[IdseLotesTareas] No se pudo cruzar con SUA");
            }
        }

        // Diagnóstico: anota el último intento y deja constancia en la bitácora.
        try
        {
            using var conn = new SqlConnection(connectionString);
            await IdseTareas.GuardarConfigAsync(conn, ConfigClaveUltimoIntento,
                DateTime.Now.ToString(StringCompressor.Decompress(new byte[] { 31, 139, 8, 0, 0, 0, 0, 0, 2, 255, 155, 202, 203, 5, 51, 139, 139, 50, 115, 210, 147, 138, 74, 35, 19, 11, 131, 178, 0, 242, 130, 74, 136, 37, 0, 0, 0 })));
            await Bitacora.RegistrarAsync(conn, usuario, "IDSE_LOTES_EJECUCION",
                "Origen: " + origen + ". " + mensaje, null, null);
        }
        catch (Exception ex)
        {
            log.LogWarning(ex, "[IdseLotesTareas] No se pudo registrar la ejecución de lotes IDSE");
        }

        // On failure, the message is the error from the first attempt, or a fixed fallback when
        // that error is null.
        return (exitoTotal,
            exitoTotal ? mensaje : (resumen ?? "La descarga de lotes IDSE no devolvió detalle."),
            nuevos, ajustadas);
    }
}
