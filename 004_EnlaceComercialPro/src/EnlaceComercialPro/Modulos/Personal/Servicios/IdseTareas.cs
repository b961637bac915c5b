/*
 * The steps of the IDSE runs (written from IdseEmisionTareas and IdseLotesTareas): download from the
 * IDSE portal, store what came down in the tray (files under <root>/Personal/IMSS_Emision|IMSS_Constancias/<slug>
 * and their rows), sum up, keep the INT_CONFIG keys, reconcile and cross-check SUA through
 * MovimientosImssService. The portal's pages and its e.firma sign-in are not in the source, so the
 * downloads answer a failure with that message and bring nothing.
 */
using System.IO.Compression;
using System.Text;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Both download methods complete at once with a failure, the SinPortal message and empty results,
/// so the save methods only receive lists that come from elsewhere. Each save method writes its
/// files under the documents root before it writes the rows that point to them. The remaining
/// members pass their arguments straight to IntConfig and MovimientosImssService.
/// </summary>
public static class IdseTareas
{
    internal const string SinPortal = "La descarga desde el portal IDSE no está disponible en esta instalación.";

    /// <summary>
    /// Completes synchronously with Exito false and an empty list, so the connection string, log
    /// and token are never used.
    /// </summary>
    public static Task<(bool Exito, string Mensaje, List<EmisionIdseResultado> Emisiones)> DescargarEmisionesIdseAsync(
        string connectionString, ILogger log, CancellationToken ct) =>
        Task.FromResult((false, SinPortal, new List<EmisionIdseResultado>()));

    /// <summary>
    /// Same fixed failure as DescargarEmisionesIdseAsync, with both trailing counts at 0 and dias
    /// unused.
    /// </summary>
    public static Task<(bool Exito, string Mensaje, List<LoteIdseResultado> Lotes, int, int)> DescargarLotesIdseAsync(
        string connectionString, ILogger log, int dias, CancellationToken ct) =>
        Task.FromResult((false, SinPortal, new List<LoteIdseResultado>(), 0, 0));

    /// <summary>
    /// Skips emissions whose Xls is null, so those keep their Id. Each other emission is written to
    /// disk and then stored as a row, and the new row Id is set back on the item. A failure on one
    /// item is logged and recorded on that item, and the loop goes on with the next one.
    /// </summary>
    public static async Task GuardarEmisionesIdseAsync(string connectionString, string rutaDocumentos, string slugEmpresa,
        List<EmisionIdseResultado> emisiones, string usuario, string origen, ILogger log)
    {
        var carpeta = Path.Combine(rutaDocumentos, "Personal", "IMSS_Emision", slugEmpresa);
        Directory.CreateDirectory(carpeta);
        using var db = new SqlConnection(connectionString);
        foreach (var e in emisiones.Where(x => x.Xls != null))
        {
            try
            {
                // GetFileName drops any folder part, so the file always lands in carpeta; with an
                // empty name the fallback pads the month, so Mes 3 gives "03" after the year.
                var nombre = Path.GetFileName(e.NombreArchivo);
                if (nombre.Length == 0) nombre = $"EmisionImss_{e.RegistroPatronal}_{e.Anio}{e.Mes:00}.xls";
                var ruta = Path.Combine(carpeta, nombre);
                // An existing file with the same name is overwritten.
                await File.WriteAllBytesAsync(ruta, e.Xls!);
                e.Id = await EmisionIdseDb.GuardarAsync(db, e, ruta, usuario, origen);
            }
            catch (Exception ex)
            {
                log.LogWarning(ex, "[IdseTareas] No se pudo guardar la emisión {Registro} {Anio}-{Mes}", e.RegistroPatronal, e.Anio, e.Mes);
                // ??= keeps any Error the item already had and only fills it when it is empty.
                e.Error ??= "No se pudo guardar la emisión.";
            }
        }
    }

    /// <summary>
    /// Produces one "registro year-month: detail" entry per emission, joined with "; ". The detail
    /// is the Error when set, otherwise both balances.
    /// </summary>
    public static string ResumenDeEmisiones(List<EmisionIdseResultado> emisiones) =>
        emisiones.Count == 0
            ? "Sin emisiones."
            : string.Join("; ", emisiones.Select(e => $"{e.RegistroPatronal} {e.Anio}-{e.Mes:00}: "
                + (e.Error ?? $"EMA {e.SaldoEma}, EBA {e.SaldoEba}")));

    /// <summary>
    /// Processes each lot in turn and returns how many were processed, and a lot counts even when
    /// it had neither PDF nor CSV. Exceptions are not caught, so a failure stops the loop and
    /// propagates. The lot row must be saved before its movements, because they are keyed by the
    /// returned loteId.
    /// </summary>
    public static async Task<int> GuardarLotesIdseAsync(string connectionString, string rutaDocumentos, string slugEmpresa,
        List<LoteIdseResultado> lotes, string usuario)
    {
        var carpeta = Path.Combine(rutaDocumentos, "Personal", "IMSS_Constancias", slugEmpresa);
        Directory.CreateDirectory(carpeta);
        using var db = new SqlConnection(connectionString);
        int guardados = 0;
        foreach (var l in lotes)
        {
            // Both files share the base name registro_loteN, with lot 7 giving "..._lote7.pdf" and
            // "..._lote7.zip".
            var baseNombre = Path.Combine(carpeta, $"{l.RegistroPatronal}_lote{l.Lote}");
            string? rutaPdf = null, rutaZip = null;
            if (l.Pdf != null) await File.WriteAllBytesAsync(rutaPdf = baseNombre + ".pdf", l.Pdf);
            if (!string.IsNullOrEmpty(l.Csv))
            {
                // ZipArchiveMode.Create needs the zip not to exist yet, so saving the same lot
                // twice throws here, while the PDF above is simply overwritten.
                using var zip = ZipFile.Open(rutaZip = baseNombre + ".zip", ZipArchiveMode.Create);
                // w is declared after zip, so it is disposed first, which flushes the Latin-1 CSV
                // entry before the archive is finalised.
                await using var w = new StreamWriter(zip.CreateEntry($"lote{l.Lote}.csv").Open(), Encoding.Latin1);
                await w.WriteAsync(l.Csv);
            }
            // rutaPdf and rutaZip stay null for whatever was not written.
            var loteId = await ConstanciasIdseDb.GuardarLoteAsync(db, l, rutaPdf, rutaZip, usuario);
            if (!string.IsNullOrEmpty(l.Csv))
                foreach (var m in LoteMovimientosImss.Parsear(l.Csv, loteId, l.Lote, null, null))
                    await ConstanciasIdseDb.GuardarMovimientoAsync(db, loteId, m);
            guardados++;
        }
        return guardados;
    }

    /// <summary>
    /// Upsert of one INT_CONFIG key with no transaction.
    /// </summary>
    public static Task GuardarConfigAsync(SqlConnection db, string clave, string valor) => IntConfig.GuardarAsync(db, clave, valor);

    /// <summary>
    /// Passes straight through to MovimientosImssService.ConciliarAsync.
    /// </summary>
    public static Task<(int, int)> ConciliarBandejaIdseAsync(string connectionString) => MovimientosImssService.ConciliarAsync(connectionString);

    /// <summary>
    /// Reads the configured SUA folder on the caller's connection.
    /// </summary>
    public static Task<string> LeerRutaSuaAsync(SqlConnection db) => MovimientosImssService.RutaSuaAsync(db);

    /// <summary>
    /// Passes straight through to MovimientosImssService.CruzarSuaYGuardarAsync with the caller's
    /// token.
    /// </summary>
    public static Task<(bool Ok, string? Error, CruceSuaResultado? Cruce, SuaDatos? Sua)> CruzarSuaAsync(
        string connectionString, ILogger log, string usuario, CancellationToken ct) =>
        MovimientosImssService.CruzarSuaYGuardarAsync(connectionString, log, usuario, ct);
}
