/*
 * Reads IMSS settings from the INT_CONFIG key/value table, pulls movements out of the files of
 * sent certificates, and reads the employer's SUA data through SuaLector behind an in-process
 * cache. CruzarSuaYGuardarAsync ties these together: it forces a fresh SUA read, gathers
 * certificate movements and live records, hands them to CruceSua.Cruzar, stores the result as JSON
 * in INT_CONFIG and then writes an audit entry. ConciliarAsync separately walks the unconfirmed
 * records and marks each one confirmed or rejected against the same certificate movements. The
 * only state shared between calls is the static SUA cache.
 */
using System.Collections.Concurrent;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Movimientos IMSS: lee la configuración IMSS (INT_CONFIG), las constancias
/// enviadas y el archivo del SUA; contrasta ambos, guarda el resultado del cruce
/// y concilia los registros activos contra las constancias enviadas.
/// </summary>
public static partial class MovimientosImssService
{
    // ====== Claves de configuración IMSS (tabla key/value INT_CONFIG) ======
    internal const string CfgRpDefault = "IMSS_REGISTRO_PATRONAL";
    internal const string CfgGuiaDefault = "IMSS_GUIA";
    internal const string CfgUmfDefault = "IMSS_UMF";

    /// <summary>Lee RP, Guía y UMF de INT_CONFIG en UNA consulta.</summary>
    public static async Task<(string Rp, string Guia, string Umf)> ConfigAsync(SqlConnection db)
    {
        // Only keys present in the table come back; a missing key ends up as an empty string
        // below, so callers test Length rather than null.
        var rows = await db.QueryAsync<(string cfg_key, string? cfg_value)>(
            "SELECT cfg_key, cfg_value FROM dbo.INT_CONFIG WHERE cfg_key IN @c",
            new { c = new[] { CfgRpDefault, CfgGuiaDefault, CfgUmfDefault } });
        // ToDictionary throws if a key appears twice, so each key must be unique in INT_CONFIG;
        // null values become empty and surrounding spaces are removed.
        var d = rows.ToDictionary(x => x.cfg_key, x => (x.cfg_value ?? "").Trim());
        return (d.GetValueOrDefault(CfgRpDefault, ""), d.GetValueOrDefault(CfgGuiaDefault, ""),
                d.GetValueOrDefault(CfgUmfDefault, ""));
    }

    /// <summary>Confirmación visual: número del REGISTRO PATRONAL leído de los
    /// archivos de constancias enviadas, o null si ninguno lo trae.</summary>
    public static async Task<string?> SugerirRegistroPatronalAsync(SqlConnection db)
    {
        // Files are taken newest first, so the most recent sent certificate that carries the
        // number decides the answer.
        var archivos = await db.QueryAsync<string>(
            @"SELECT RutaArchivo
                FROM dbo.Alta_Constancia_Encabezado WITH (NOLOCK)
               WHERE Estatus='ENVIADO'
               ORDER BY Fecha_Registro DESC");
        foreach (var archivo in archivos)
        {
            try
            {
                var texto = await File.ReadAllTextAsync(archivo, Encoding.UTF8, default);
                // Looks for the words Registro Patronal, skips any non-digit characters, then
                // captures one uppercase letter followed by ten digits.
                var m = Regex.Match(texto, @"Registro\s+Patronal\D*([A-Z]\d{10})");
                if (m.Success) return m.Groups[1].Value;
            }
            catch { }   // archivo ausente o ilegible → se prueba el siguiente
        }
        // Reached when there are no sent certificates or none of their files contains the pattern.
        return null;
    }

    // ====== Constancias enviadas (SOLO LECTURA de Alta_Constancia_*) =======
    /// <summary>
    /// Movimientos de las constancias ENVIADAS, adaptados a
    /// <see cref="MovimientoConstancia"/> (NSS, tipo, fecha, lote). Lee el archivo
    /// de cada constancia; un archivo que no se puede leer se omite.
    /// </summary>
    public static async Task<List<MovimientoConstancia>> MovimientosDeConstanciasAsync(SqlConnection db)
    {
        const string sql = @"SELECT ID_Empleado, Clave, RutaArchivo,
                                    CONVERT(date,Fecha_Registro) AS Fecha,
                                    LTRIM(RTRIM(CL_SEGURO_SOCIAL)) AS Nss
                               FROM dbo.Alta_Constancia_Encabezado
                              WHERE Estatus='ENVIADO'";
        var lista = new List<MovimientoConstancia>();
        // Dapper fills the tuple by column position, so the Clave column lands in Lote; the SELECT
        // column order must match the tuple order.
        var encs = await db.QueryAsync<(int Id, long Lote, string Archivo, DateTime? Fecha, string Nss)>(sql);
        foreach (var r in encs)
        {
            string texto;
            try
            {
                texto = await File.ReadAllTextAsync(r.Archivo, Encoding.UTF8, default);   // solo lectura
            }
            catch { continue; }
            // Parsing is delegated per header, and a single certificate file may contribute
            // several movements.
            lista.AddRange(ConstanciaService.MovimientosDeConstancia(texto, r.Id, r.Lote, r.Fecha, r.Nss));
        }
        return lista;
    }

    // Ruta de la carpeta del SUA (INT_CONFIG). Sin valor por defecto; si falta,
    // LeerSuaAsync devuelve el aviso para capturarla.
    public static async Task<string> RutaSuaAsync(SqlConnection db)
        => (await db.ExecuteScalarAsync<string>(
            "SELECT cfg_value FROM dbo.INT_CONFIG WHERE cfg_key=@c",
            new { c = "IMSS_RUTA_SUA" })
            ?? "").Trim();

    // forzar=false → usa la COPIA en caché mientras el archivo no cambie de
    // fecha de modificación y no caduque por tiempo; forzar=true = RECARGAR.
    // Caché por base de datos + ruta + registro patronal.
    private static readonly ConcurrentDictionary<string, (DateTime Tick, DateTime Mod, SuaDatos Dato)>
        CacheSua = new();

    // Busca un movimiento/asegurado del .sua por NSS + tipo + fecha.
    public static bool EstaEnSua(SuaDatos sua, string nss, string tipo, DateTime fecha)
    {
        // Dates are compared by day only, so a movement at 09:00 still matches a date given at
        // midnight.
        if (sua.Movimientos.Any(m => m.Nss == nss && m.TipoIdse == tipo && m.Fecha.Date == fecha.Date)) return true;
        // Only for type "8" does an insured whose alta date falls on the same day also count; a
        // null FechaAlta never matches.
        return tipo == "8" && sua.Asegurados.Any(a => a.Nss == nss && a.FechaAlta?.Date == fecha.Date);
    }

    /// <summary>PASO EXPLÍCITO: lee y parsea el .sua. Lo ejecuta el usuario con
    /// "Leer .sua" / "Recargar .sua". Devuelve los datos o el aviso claro.</summary>
    public static async Task<(bool Ok, string? Error, SuaDatos? Datos)> LeerSuaAsync(
        string connectionString, ILogger log, bool forzar = false, CancellationToken ct = default)
    {
        await using var db = new SqlConnection(connectionString);
        var ruta = await RutaSuaAsync(db);
        // The route is checked before the employer registration, so with both missing the user
        // sees the route message first.
        if (ruta.Length == 0)
            return (false, "No está configurada la ruta del SUA. Captúrela en la configuración.", null);
        var rp = (await ConfigAsync(db)).Rp;
        if (rp.Length == 0)
            return (false, "No está configurado el registro patronal IMSS (IMSS_REGISTRO_PATRONAL).", null);
        // The key separates databases and employer registrations, while upper-casing the route
        // makes paths that differ only in letter case share one entry.
        var clave = string.Concat(db.Database, "|", ruta.ToUpperInvariant(), "|", rp);
        DateTime modificado;
        // If the timestamp cannot be read, MinValue is used, and a cached entry stays valid as
        // long as reading keeps failing the same way.
        try { modificado = File.GetLastWriteTime(Path.Combine(ruta, "SUA.MDB")); }
        catch { modificado = DateTime.MinValue; }
        // Example: data cached at 10:00 with an unchanged SUA.MDB timestamp is reused until 10:10;
        // after that, or once the file changes, it is read again.
        if (!forzar && CacheSua.TryGetValue(clave, out var c)
            && c.Tick > DateTime.Now.AddMinutes(-10) && c.Mod == modificado)
            return (true, null, c.Dato);
        // Only successful reads that return data are cached; an error is returned as-is and not
        // stored, so the next call tries again.
        var r = await SuaLector.LeerAsync(ruta, rp, log, ct);
        if (r.Item1 && r.Item3 != null)
            CacheSua[clave] = (DateTime.Now, modificado, r.Item3);
        return r;
    }

    /// <summary>PASO EXPLÍCITO: lee el .sua (recargándolo), contrasta movimientos y
    /// constancias enviadas y GUARDA el resultado en IMSS_MOVIMIENTOS_CRUCE_SUA
    /// más su bitácora. Escritura de bitácora fail-safe (no oculta el cruce real
    /// si falla).</summary>
    public static async Task<(bool Ok, string? Error, CruceSuaResultado? Cruce, SuaDatos? Sua)> CruzarSuaYGuardarAsync(
        string connectionString, ILogger log, string usuario, CancellationToken ct = default)
    {
        // Passing forzar=true bypasses the cache but still refreshes it with the new read.
        var (ok, error, sua) = await LeerSuaAsync(connectionString, log, true, ct);
        if (!ok || sua == null) return (false, error, null, null);

        await using var db = new SqlConnection(connectionString);
        var enviados = await MovimientosDeConstanciasAsync(db);
        // Soft-deleted records are left out, so they never appear in the comparison.
        var registrados = (await db.QueryAsync<MovimientoEnviado>(
            @"SELECT * FROM [dbo].[Personal_Movimientos_Registros]
               WHERE ISNULL([EliminadoLogico],0)=0")).ToList();
        // Today's date is the reference day that SuaCruce.Cruzar receives for comparing the
        // records.
        var cruce = SuaCruce.Cruzar(sua, enviados, DateTime.Today, registrados);

        // Dates are written as formatted strings, and lotes counts distinct batch numbers across
        // all certificate movements.
        var json = JsonSerializer.Serialize(new
        {
            fecha = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
            cruce.Limpio,
            desde = cruce.Desde?.ToString("yyyy-MM-dd"),
            cruce.ActivosSua,
            cruce.Comparados,
            cruce.Coinciden,
            sinPresentar = cruce.SinPresentar.Select(FilaJson),
            automaticasSalarioMinimo = cruce.AutomaticasSalarioMinimo.Select(FilaJson),
            pendientesConfirmar = cruce.PendientesConfirmar.Select(FilaJson),
            enviadosFaltaSua = cruce.EnviadosFaltaSua.Select(FilaJson),
            soloImss = cruce.SoloImss.Select(FilaJson),
            rechazados = cruce.Rechazados.Select(FilaJson),
            cruce.Avisos,
            patron = sua.NombrePatron,
            uma = sua.Uma,
            umaDesde = sua.UmaDesde?.ToString("yyyy-MM-dd"),
            prima = sua.PrimaRt,
            inpc = sua.InpcUltimo,
            suaModificado = sua.ArchivoModificado.ToString("yyyy-MM-dd HH:mm:ss"),
            lotes = enviados.Select(x => x.Lote).Distinct().Count()
        });
        // The result is saved before the audit entry, so it persists even if the audit write then
        // fails.
        await IntConfig.GuardarAsync(db, "IMSS_MOVIMIENTOS_CRUCE_SUA", json);

        try
        {
            // The rejected count in the audit text includes only rows that are not yet resolved.
            await Bitacora.RegistrarAsync(db, usuario, "IMSS_CRUCE_SUA",
                $"Comparados: {cruce.Comparados}; coinciden: {cruce.Coinciden}; sin presentar: {cruce.SinPresentar.Count}; solo IMSS: {cruce.SoloImss.Count}; rechazados: {cruce.Rechazados.Count(x => !x.Resuelto)}",
                null, null);
        }
        catch { /* la bitácora no oculta el resultado del cruce */ }

        return (true, null, cruce, sua);
    }

    /// <summary>
    /// Shapes one comparison row for the JSON, with dates reduced to yyyy-MM-dd and null dates
    /// written as null.
    /// </summary>
    private static object FilaJson(CruceSuaFila f) => new
    {
        f.Nss,
        f.Nombre,
        f.Tipo,
        fecha = f.Fecha?.ToString("yyyy-MM-dd"),
        f.Lote,
        f.Detalle,
        f.Resuelto,
        vence = f.VencePlazo?.ToString("yyyy-MM-dd")
    };

    /// <summary>Concilia los registros activos contra las constancias ENVIADAS:
    /// marca como confirmados los que tienen constancia y anota el error de los
    /// rechazados. NUNCA borra. Devuelve (confirmados, rechazados).</summary>
    public static async Task<(int, int)> ConciliarAsync(string connectionString)
    {
        await using var db = new SqlConnection(connectionString);
        // When the records table does not exist, the method returns (0, 0) without reading any
        // certificate files.
        if (await db.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID('dbo.Personal_Movimientos_Registros','U') IS NULL THEN 0 ELSE 1 END")
            != 1) return (0, 0);
        // Only live, unconfirmed rows are taken; Fecha keeps the day for matching confirmations
        // and Registro keeps the full timestamp for matching rejections.
        var activos = (await db.QueryAsync<(int Id, string Nss, string Tipo,
            DateTime Fecha, DateTime Registro, long? Lote, DateTime? Rechazo)>(@"SELECT [Id],[RegistroPatronal] AS Nss,[TipoAviso] AS Tipo,
               CONVERT(date,[FechaRegistro]) AS Fecha, CONVERT(datetime2,[FechaRegistro]) AS Registro,
               [LoteConstancia] AS Lote, [FechaRechazo] AS Rechazo
               FROM [dbo].[Personal_Movimientos_Registros]
              WHERE ISNULL([EliminadoLogico],0)=0 AND ISNULL([ConfirmadoPorSUA],0)=0")).ToList();
        // Returning here avoids reading every certificate file when there is nothing to reconcile.
        if (activos.Count == 0) return (0, 0);
        var enviados = await MovimientosDeConstanciasAsync(db);
        int total = 0, rechazados = 0;
        foreach (var r in activos)
        {
            // Confirmation is tried first, so a record that matches a sent movement is never
            // checked for rejection.
            var enviado = ConstanciaService.EncontrarParaMovimiento(enviados, r.Nss, r.Tipo, r.Fecha);
            if (enviado != null)
            {
                // The WHERE clause repeats the live and unconfirmed guards, so a row confirmed in
                // the meantime updates nothing; COALESCE keeps any earlier confirmation date and
                // any non-blank origin.
                int updE = await db.ExecuteAsync(
                    @"UPDATE [dbo].[Personal_Movimientos_Registros]
                         SET [ConfirmadoPorSUA]=1,
                             [LoteConstancia]=@l,
                             [FechaConfirmacionSUA]=COALESCE([FechaConfirmacionSUA],SYSUTCDATETIME()),
                             [OrigenConfirmacionSUA]=COALESCE(NULLIF(LTRIM(RTRIM([OrigenConfirmacionSUA])),''),'ENVIADO_CONSTANCIA')
                       WHERE [Id]=@id AND ISNULL([EliminadoLogico],0)=0 AND ISNULL([ConfirmadoPorSUA],0)=0",
                    new { l = enviado.Lote, id = r.Id });
                // Adds the rows actually changed, 0 or 1 per record, so the count reflects real
                // updates rather than matches found.
                total += updE;
                continue;
            }
            // Rejection matching also receives the record's stored batch and earlier rejection
            // date.
            var rechazo = ConstanciaService.EncontrarRechazoParaMovimiento(
                enviados, r.Nss, r.Tipo, r.Registro, r.Lote, r.Rechazo);
            if (rechazo == null) continue;
            int updR = await db.ExecuteAsync(
                @"UPDATE [dbo].[Personal_Movimientos_Registros]
                     SET [LoteConstancia]=@l,
                         [ErrorConstancia]=@e,
                         [FechaRechazo]=SYSUTCDATETIME()
                   WHERE [Id]=@id",
                new
                {
                    l = rechazo.Lote,
                    e = rechazo.Error.Length > 500 ? rechazo.Error.Substring(0, 500) : rechazo.Error,
                    id = r.Id
                });
            rechazados += updR;
        }
        // Returns the confirmed count first and the rejected count second; records matching
        // neither are left unchanged.
        return (total, rechazados);
    }
}
