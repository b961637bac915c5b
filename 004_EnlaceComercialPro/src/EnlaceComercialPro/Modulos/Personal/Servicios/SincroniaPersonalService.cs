/*
 * Runs a background loop that, every six minutes and for each company returned by
 * PersonalBases.ConPersonal, imports the JSON files waiting in that company's inbox folder through
 * NomhsePersonalManifiesto and moves each one into a "procesados" or "error" subfolder that keeps
 * the newest 30 files. Inside a morning window, the same pass also reads the manifest, syncs its
 * non-low-priority findings into Personal_Avatar and sends one notification about the findings
 * that were not stored before. The only state shared across passes is the time of the last daily
 * summary.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Ingesta periódica de personal. Por cada empresa procesa los ficheros que el extractor
/// deja en su bandeja, los registra en la base de la empresa y los archiva. Una vez al día
/// compara los hallazgos del manifiesto con los ya registrados y avisa a seguridad de los nuevos.
/// </summary>
public sealed class SincroniaPersonalService : Microsoft.Extensions.Hosting.BackgroundService
{
    /// <summary>
    /// Used as the notification type for every alert this service sends.
    /// </summary>
    public const string TipoAviso = "SINC_PERSONAL";
    private readonly IServiceProvider _sp;
    private readonly ILogger<SincroniaPersonalService> _log;
    /// <summary>
    /// Held only in memory, so it restarts at MinValue and the first pass inside the morning window
    /// always runs the summary, including after a restart.
    /// </summary>
    private DateTime _ultimoResumenDiario = DateTime.MinValue;

    public SincroniaPersonalService(IServiceProvider sp, ILogger<SincroniaPersonalService> log)
    { _sp = sp; _log = log; }

    /// <summary>Ruta de la bandeja, una subcarpeta por empresa.</summary>
    public static string CarpetaEntrada(string empresaId)
    {
        // Only letters, digits, '-' and '_' survive, so "emp/../01" becomes "emp01"; a null or
        // fully filtered id leaves the path at the "entrada" folder itself.
        var carpeta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceSuite", "ProcesadorDatos", "entrada",
            new string((empresaId ?? "").Where(ch => char.IsLetterOrDigit(ch) || ch == '-' || ch == '_').ToArray()));
        return carpeta;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // A cancellation during either delay ends the service quietly instead of throwing.
        try { await Task.Delay(TimeSpan.FromSeconds(110), ct); }
        catch { return; }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                using var sc = _sp.CreateScope();
                var personal = sc.ServiceProvider.GetRequiredService<PersonalBases>();
                var ahora = DateTime.Now;
                // Resumen diario por la mañana, como mucho uno cada 20 horas
                bool diario = ahora.Hour is >= 8 and < 10 && (ahora - _ultimoResumenDiario).TotalHours >= 20;
                foreach (var (empresaId, conn) in personal.ConPersonal())
                {
                    if (ct.IsCancellationRequested) break;
                    // Each company and each step has its own catch, so one failure is logged and
                    // the loop moves on; the summary still runs when ingestion failed.
                    try { await ProcesarEmpresa(conn, empresaId); }
                    catch (Exception ex) { _log.LogError(ex, "Sincronía personal {E}", empresaId); }
                    if (diario)
                        try { await ResumenDiario(conn, empresaId); }
                        catch (Exception ex) { _log.LogError(ex, "Resumen diario personal {E}", empresaId); }
                }
                // Set after the loop ends, even when cancellation stopped it partway through the
                // companies.
                _ultimoResumenDiario = diario ? DateTime.Now : _ultimoResumenDiario;
            }
            catch (Exception ex) { _log.LogError(ex, "Bucle sincronía personal"); }
            try { await Task.Delay(TimeSpan.FromSeconds(360), ct); }
            catch { return; }
        }
    }

    private async Task ProcesarEmpresa(string conn, string empresaId)
    {
        var carpeta = CarpetaEntrada(empresaId);
        if (!Directory.Exists(carpeta)) return;
        // Oldest files are ingested first, by last write time.
        var ficheros = Directory.GetFiles(carpeta, "*.json").OrderBy(f => File.GetLastWriteTimeUtc(f)).ToList();
        if (ficheros.Count == 0) return;
        await using var cn = new SqlConnection(conn);
        await cn.OpenAsync();
        // Sin el módulo instalado no hay dónde registrar los ficheros
        if (await cn.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN OBJECT_ID('Personal_Archivo') IS NULL THEN 0 ELSE 1 END") == 0) return;
        foreach (var fichero in ficheros)
        {
            // Se deja tiempo a que el extractor termine de escribir el fichero
            if ((DateTime.UtcNow - File.GetLastWriteTimeUtc(fichero)).TotalSeconds < 10) continue;
            var destino = "procesados";
            try
            {
                // 50 MiB is 52,428,800 bytes; a larger file throws and is moved to "error" without
                // being read.
                if (new FileInfo(fichero).Length > 50 * 1024 * 1024)
                    throw new ArgumentException("Fichero de personal demasiado grande");
                var json = await File.ReadAllTextAsync(fichero);
                using var doc = JsonDocument.Parse(json);
                var (altas, cambios, _) = await NomhsePersonalManifiesto.IngestarAsync(cn, doc.RootElement, "NOMHSE", "bandeja");
                _log.LogInformation("Personal {E}: {Altas} altas, {Cambios} cambios", empresaId, altas, cambios);
            }
            catch (Exception ex)
            {
                destino = "error";
                _log.LogError(ex, "Fichero de personal con error {E} {F}", empresaId, Path.GetFileName(fichero));
            }
            try
            {
                // Both outcomes are archived the same way, and a failure here is swallowed, so the
                // file stays in the inbox and is ingested again on the next pass.
                var archivo = Path.Combine(carpeta, destino);
                Directory.CreateDirectory(archivo);
                // The local timestamp prefix keeps names apart, and overwrite is on, so two moves
                // of the same name within one second replace each other.
                File.Move(fichero, Path.Combine(archivo, DateTime.Now.ToString("yyyyMMdd_HHmmss_") + Path.GetFileName(fichero)), true);
                // Keeps the 30 files with the newest write time in this subfolder and deletes the
                // rest one by one, ignoring files that cannot be deleted.
                foreach (var viejo in Directory.GetFiles(archivo, "*.json").OrderByDescending(f => File.GetLastWriteTimeUtc(f)).Skip(30))
                {
                    try { File.Delete(viejo); }
                    catch { }
                }
            }
            catch { }
        }
    }

    /// <summary>Revisión diaria: registra los hallazgos del manifiesto y avisa de los nuevos.</summary>
    private async Task ResumenDiario(string conn, string empresaId)
    {
        await using var cn = new SqlConnection(conn);
        await cn.OpenAsync();
        if (await cn.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN OBJECT_ID('Personal_Avatar') IS NULL THEN 0 ELSE 1 END") == 0) return;
        // With no archived file yet there is no manifest to compare, so nothing is stored or sent.
        if (await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM Personal_Archivo") == 0) return;
        var (manifiesto, _) = await NomhsePersonalManifiesto.LeerAsync(cn);
        // Drops only findings whose priority is exactly "baja" and builds a key such as "C7-1042"
        // from the finding code and the file key.
        var hallazgos = manifiesto.SelectMany(f => f.Hallazgos.Where(h => h.Prioridad != "baja")
                .Select(h => (Codigo: $"{h.Codigo}-{f.Clave}", f.Nombre, h.Texto))).ToList();
        var previas = (await cn.QueryAsync<string>(
            "SELECT DISTINCT Clave FROM Personal_Avatar")).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Sólo se avisa de lo nuevo respecto a lo ya registrado
        var nuevos = hallazgos.Where(a => !previas.Contains(a.Codigo)).ToList();
        var claves = hallazgos.Select(a => a.Codigo).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Stored keys missing from today's manifest are deleted, so a finding that disappears and
        // later returns is reported as new again.
        var invisibles = previas.Where(p => !claves.Contains(p)).ToList();
        foreach (var c in invisibles)
            await cn.ExecuteAsync("DELETE FROM Personal_Avatar WHERE Clave=@c", new { c });
        // Updates the row for the key or inserts it, cutting the key to 39 characters and "Nombre:
        // Texto" to 499.
        foreach (var a in hallazgos)
            await cn.ExecuteAsync("""
                UPDATE Personal_Avatar SET Texto=@d WHERE Clave=@c
                IF @@ROWCOUNT=0 INSERT INTO Personal_Avatar(Clave,Texto) VALUES(@c,@d)
                """, new { c = a.Codigo.Length > 39 ? a.Codigo.Substring(0, 39) : a.Codigo, d = $"{a.Nombre}: {a.Texto}".Length > 499 ? $"{a.Nombre}: {a.Texto}".Substring(0, 499) : $"{a.Nombre}: {a.Texto}" });
        // With 8 new findings the title is "8 avisos…", the body lists the first 6 joined by " · "
        // and ends with " · +2 más en Personal."
        if (nuevos.Count > 0)
            await AvisarASeguridad(empresaId, nuevos.Count == 1 ? "Aviso de seguridad de personal" : $"{nuevos.Count} avisos de seguridad de personal",
                string.Join(" · ", nuevos.Take(6).Select(n => $"{n.Nombre}: {n.Texto}")) + (nuevos.Count > 6 ? $" · +{nuevos.Count - 6} más en Personal." : ""));
    }

    /// <summary>
    /// Every alert from this service links to the /Personal/Avatares page.
    /// </summary>
    private Task AvisarASeguridad(string empresaId, string titulo, string mensaje)
        => Notificar(_sp, empresaId, TipoAviso, titulo, mensaje, "/Personal/Avatares");

    /// <summary>Envía el aviso a los usuarios de seguridad de la empresa.</summary>
    internal static async Task Notificar(IServiceProvider sp, string empresaId, string tipo, string titulo, string mensaje, string url)
    {
        using var scope = sp.CreateScope();
        var svc = scope.ServiceProvider.GetService<INotificacionesService>();
        var conn = scope.ServiceProvider.GetService<Microsoft.Extensions.Configuration.IConfiguration>()?.GetConnectionString("ServidorWeb");
        // Without the notification service or the "ServidorWeb" connection string, nothing is sent
        // and no error is raised.
        if (svc is null || string.IsNullOrWhiteSpace(conn)) return;
        List<string> usuarios;
        await using (var cn = new SqlConnection(conn))
        {
            await cn.OpenAsync();
            // Si existe el filtro de seguridad se usa; si no, los roles de gerencia
            var conAviso = await cn.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM sys.columns WHERE name='AvisoSeguridad' AND object_id=OBJECT_ID('Seg_Avatar')") == 1;
            // Blank ids are removed and duplicates merged before the list is capped at 50
            // recipients.
            usuarios = (await cn.QueryAsync<string>(
                "SELECT IdUsuario FROM Seg_Avatar WHERE IdEmpresa=@emp" + (conAviso ? " AND AvisoSeguridad=1" : " AND IdRol IN (1,2)"),
                new { emp = empresaId }))
                .Where(x => !string.IsNullOrWhiteSpace(x)).Distinct(StringComparer.Ordinal).Take(50).ToList();
        }
        if (usuarios.Count == 0) return;
        var titulito = titulo.Length > 90 ? titulo.Substring(0, 90) : titulo;
        // The body is cut to 495 characters and an ellipsis is added, so it is at most 496
        // characters long.
        var cuerpo = mensaje.Length > 495 ? mensaje.Substring(0, 495) + "…" : mensaje;
        await svc.EnviarAVariosAsync(usuarios, tipo, titulito, cuerpo, url, "#dc2626");
    }
}
