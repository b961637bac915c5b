/*
 * The services the main file of the IMSS movements controller (MovimientosImssController.cs) calls by
 * name, written from that caller and joined to the work this generation already has: the DISPMAG
 * files and their movements are the ArchivoImss/MovimientosImss rows of MovimientosImssDatos, checked
 * and written by DispmagFormato; the IDSE rehearsal, submission and receipts go through
 * IdseEmisionService (whose portal pages are not in the source, so they answer that the portal is not
 * available); the SUA cross-check is MovimientosImssService.CruzarSuaYGuardarAsync; the module settings
 * are kept in the company's INT_CONFIG key/value table under "<module>.<key>" (values as base64 of
 * their bytes). The catalogue of load types (TipoCargaService) is not in the source: compile-only.
 */
using System.Data;
using System.Net;
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Administracion.Servicios;

/// <summary>Resultado de generar una DISPMAG.</summary>
public sealed class ResultadoDispmag
{
    public List<string> Errores { get; } = new();
    public List<MovimientoImss> Movimientos { get; } = new();
    public string ArchivoNombre { get; set; } = "";
    public int? LogId { get; set; }
    /// <summary>
    /// A run that returns early never sets LogId, so even a run with no errors is not Ok until the
    /// file is registered.
    /// </summary>
    public bool Ok => Errores.Count == 0 && LogId is not null;
}

/// <summary>Un archivo DISPMAG generado (fila de ArchivoImss) con sus movimientos.</summary>
public sealed class ArchivoDispmag
{
    public int Id { get; set; }
    public string ArchivoNombre { get; set; } = "";
    public string Tipo { get; set; } = "";
    public int Registros { get; set; }
    public DateTime? Generado { get; set; }
    public string? GeneradoPor { get; set; }
    public string? Estado { get; set; }
    public long? LoteIdse { get; set; }
    public int Errores { get; set; }
    public List<int> MovimientoIds { get; set; } = new();
    /// <summary>El contenido vive en disco (<see cref="Fichero"/>); no se guarda en la fila.</summary>
    public byte[]? Contenido { get; set; }
    public string? Fichero { get; set; }
    public string? RutaAcuse { get; set; }
    public DateTime? FDesde { get; set; }
    public DateTime? FHasta { get; set; }
    /// <summary>
    /// A single-element list when LoteIdse is set, otherwise empty, which is the shape
    /// MovimientosPorLoteAsync takes.
    /// </summary>
    public List<long> IdsLote => LoteIdse is { } l ? new List<long> { l } : new List<long>();
}

/// <summary>
/// Generado is filled only by MovimientosPorLoteAsync, from the file's FechaGeneracion;
/// ColumnasMovimiento does not select it, so it stays null in MovimientosPorRangoGeneradoAsync.
/// </summary>
public sealed class MovimientoDeArchivo
{
    public int Id { get; set; }
    public string TipoMovimiento { get; set; } = "";
    public string Nss { get; set; } = "";
    public string? ApellidoPaterno { get; set; }
    public string? ApellidoMaterno { get; set; }
    public string? Nombre { get; set; }
    public string? Curp { get; set; }
    public string? ClaveTrabajador { get; set; }
    public DateTime? Fecha { get; set; }
    public DateTime? Generado { get; set; }
    public decimal? Sbc { get; set; }
}

/// <summary>
/// GenerarYCruzarSuaAsync never sets LoteId or EsGlobal, so they keep their defaults.
/// </summary>
public sealed class ResultadoCruceDispmagSua
{
    public long? LoteId { get; set; }
    public bool EsGlobal { get; set; }
    public int Movimientos { get; set; }
    public int Diferencias { get; set; }
    public string RpAg { get; set; } = "";
    public int EmpleadosSucursal { get; set; }
    public int MovEnSuaSinEmpleadoBd { get; set; }
}

/// <summary>DISPMAG: generación, listado, contenido, movimientos y acuse de cada archivo.</summary>
public static class MovimientosService
{
    /// <summary>
    /// The aliases match the property names of MovimientoDeArchivo, so Dapper maps FechaMovimiento
    /// to Fecha.
    /// </summary>
    private const string ColumnasMovimiento = @"Id, TipoMovimiento, Nss, ApellidoPaterno, ApellidoMaterno, Nombre, Curp, ClaveTrabajador,
                   FechaMovimiento AS Fecha, Sbc";

    /// <summary>
    /// Genera la DISPMAG del bloque (<c>DIA</c> = hoy, <c>SEM</c> = desde el lunes, <c>QNA</c> = desde el 1 o el 16,
    /// <c>OPERACION</c> = todo lo pendiente): los movimientos sin archivo, con la guía y la UMF configuradas,
    /// pasan por <see cref="DispmagFormato.Validar"/> y <see cref="DispmagFormato.Archivo"/>; el archivo va a
    /// <paramref name="raiz"/> y queda registrado (ArchivoImss) con sus movimientos.
    /// </summary>
    public static async Task<ResultadoDispmag> GenerarAsync(string connectionString, string raiz, string tipo)
    {
        var res = new ResultadoDispmag();
        var hoy = DateTime.Today;
        // SEM goes back to Monday: Wednesday (3) gives (3+6)%7=2 days back, and Sunday (0) gives
        // 6. QNA on day 20 starts on the 16th. Any other tipo, OPERACION included, leaves desde
        // null, so there is no date filter.
        DateTime? desde = tipo switch
        {
            "DIA" => hoy,
            "SEM" => hoy.AddDays(-(((int)hoy.DayOfWeek + 6) % 7)),
            "QNA" => new DateTime(hoy.Year, hoy.Month, hoy.Day <= 15 ? 1 : 16),
            _ => null
        };
        await using var db = new SqlConnection(connectionString);
        await db.OpenAsync();
        // The settings are read before the transaction begins; only the select and the
        // registration run inside it.
        var cfg = await MovimientosImssService.ConfigAsync(db);
        using var tx = db.BeginTransaction();
        // splitOn puts Id into the int and everything from RegistroPatronal on into
        // MovimientoImss. Rows already in a file or with Estatus Error are left out. The ORDER BY
        // (registro, day, NSS) sets the order of the file's lines. The ISNULL defaults give the
        // formatter no nulls in those columns.
        var filas = (await db.QueryAsync<int, MovimientoImss, (int Id, MovimientoImss Mov)>(@"SELECT Id, RegistroPatronal, Nss,
                   ISNULL(ApellidoPaterno,'') AS ApellidoPaterno, ISNULL(ApellidoMaterno,'') AS ApellidoMaterno, Nombre,
                   ISNULL(Sbc,0) AS Sbc, ISNULL(TipoTrabajador,1) AS TipoTrabajador, ISNULL(TipoSalario,0) AS TipoSalario,
                   ISNULL(Jornada,0) AS Jornada, FechaMovimiento AS Fecha, ISNULL(Umf,'') AS Umf, TipoMovimiento,
                   ISNULL(ClaveTrabajador,'') AS ClaveTrabajador, ISNULL(Curp,'') AS Curp, ISNULL(CausaBaja,'') AS CausaBaja
              FROM MovimientosImss
             WHERE ArchivoId IS NULL AND Estatus <> @error AND (@desde IS NULL OR FechaMovimiento >= @desde)
             ORDER BY RegistroPatronal, CAST(FechaMovimiento AS DATE), Nss",
            (id, m) => (id, m), new { error = "Error", desde }, tx, splitOn: "RegistroPatronal")).ToList();
        foreach (var (_, m) in filas)
        {
            // The configured guía always replaces the row's value, while the UMF is filled only
            // when the row has none.
            m.Guia = cfg.Guia;
            if (m.Umf.Length == 0) m.Umf = cfg.Umf;
            res.Movimientos.Add(m);
            // Every row is validated before any return, so all errors come back at once, each
            // prefixed with its NSS.
            res.Errores.AddRange(DispmagFormato.Validar(m).Select(e => $"{m.Nss}: {e}"));
        }
        // Checked after the loop; with no rows this is the only error.
        if (filas.Count == 0) { res.Errores.Add("No hay movimientos pendientes para este bloque."); return res; }
        var patrones = filas.Select(f => f.Mov.RegistroPatronal).Distinct().ToList();
        // The file name and the registration both use patrones[0], which is why a mix of registros
        // is refused.
        if (patrones.Count > 1) res.Errores.Add("Hay movimientos de más de un registro patronal: genere una DISPMAG por patrón.");
        if (res.Errores.Count > 0) return res;

        string contenido;
        // Only ArgumentException becomes an error entry; other exceptions propagate, and the
        // uncommitted transaction is then disposed.
        try { contenido = DispmagFormato.Archivo(res.Movimientos); }
        catch (ArgumentException ex) { res.Errores.Add(ex.Message); return res; }

        Directory.CreateDirectory(raiz);
        // Uses the local time to the second, so SEM for registro R gives
        // DISPMAG_SEM_R_yyyyMMdd_HHmmss.TXT.
        res.ArchivoNombre = $"DISPMAG_{tipo}_{patrones[0]}_{DateTime.Now:yyyyMMdd_HHmmss}.TXT";
        var ruta = Path.Combine(raiz, res.ArchivoNombre);
        await File.WriteAllTextAsync(ruta, contenido, Encoding.Latin1);
        // The file row is linked to the Ids of exactly the rows that went into the file.
        res.LogId = await MovimientosImssDatos.RegistrarArchivoAsync(db, tx, tipo, patrones[0], res.ArchivoNombre, ruta,
            filas.Select(f => f.Id).ToArray(), "");
        // Commits only after the file is on disk and registered; every earlier return ends without
        // a commit.
        tx.Commit();
        return res;
    }

    /// <summary>
    /// The flags tell MovimientosImssDatos.ArchivosAsync which optional columns to read, and the
    /// acuse check runs only when conIdse is true. All movements that belong to a file are read in
    /// a single query and grouped by ArchivoId. A file with no movements gets an empty group, so
    /// Errores is 0 and MovimientoIds is empty.
    /// </summary>
    public static async Task<List<ArchivoDispmag>> ArchivosAsync(string connectionString)
    {
        await using var db = new SqlConnection(connectionString);
        var conIdse = await MovimientosImssDatos.ConEstadoIdseAsync(db);
        var conAcuse = conIdse && await MovimientosImssDatos.ConAcuseAsync(db);
        var filas = await MovimientosImssDatos.ArchivosAsync(db, conIdse, conAcuse);
        var movs = (await db.QueryAsync<(int Id, int ArchivoId, string Estatus)>(
            "SELECT Id, ArchivoId, Estatus FROM MovimientosImss WHERE ArchivoId IS NOT NULL")).ToLookup(m => m.ArchivoId);
        return filas.Select(f =>
        {
            // Each row is read by column name. Estado and LoteIdse use TryGetValue because the row
            // may not carry those columns.
            var d = (IDictionary<string, object?>)f;
            var id = (int)d["Id"]!;
            return new ArchivoDispmag
            {
                Id = id,
                ArchivoNombre = d["Nombre"] as string ?? "",
                Tipo = d["Tipo"] as string ?? "",
                Registros = d["TotalMovimientos"] is int n ? n : 0,
                Generado = d["FechaGeneracion"] as DateTime?,
                GeneradoPor = d["GeneradoPor"] as string,
                Estado = d.TryGetValue("Enviado", out var e) ? e as string : null,
                LoteIdse = d.TryGetValue("LoteIdse", out var l) && l is not null ? Convert.ToInt64(l) : null,
                Errores = movs[id].Count(m => m.Estatus == "Error"),
                MovimientoIds = movs[id].Select(m => m.Id).ToList()
            };
        }).ToList();
    }

    /// <summary>
    /// Opens its own connection; the overload below lets a caller reuse one.
    /// </summary>
    public static async Task<ArchivoDispmag?> ObtenerAsync(string connectionString, int id)
    {
        await using var db = new SqlConnection(connectionString);
        return await ObtenerAsync(db, id);
    }

    /// <summary>
    /// Returns null for an unknown id. FDesde and FHasta are the earliest and latest movement
    /// dates, and both are null when the file has no movements. Contenido, Estado and Errores are
    /// not filled here.
    /// </summary>
    public static Task<ArchivoDispmag?> ObtenerAsync(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<ArchivoDispmag>(@"SELECT a.Id, a.Nombre AS ArchivoNombre, a.Tipo, a.TotalMovimientos AS Registros,
                   a.FechaGeneracion AS Generado, a.GeneradoPor, a.Ruta AS Fichero, a.LoteIdse, a.RutaAcuse,
                   (SELECT MIN(m.FechaMovimiento) FROM MovimientosImss m WHERE m.ArchivoId = a.Id) AS FDesde,
                   (SELECT MAX(m.FechaMovimiento) FROM MovimientosImss m WHERE m.ArchivoId = a.Id) AS FHasta
              FROM ArchivoImss a WHERE a.Id = @id", new { id });

    /// <summary>Texto del acuse IMSS guardado para el archivo, o null.</summary>
    public static async Task<string?> TextoAcuseAsync(string connectionString, ArchivoDispmag arc) =>
        !string.IsNullOrEmpty(arc.RutaAcuse) && File.Exists(arc.RutaAcuse) ? await File.ReadAllTextAsync(arc.RutaAcuse) : null;

    /// <summary>
    /// Returns a new dictionary, so callers can change it without touching DispmagFormato.Tipos;
    /// the connection string is not used.
    /// </summary>
    public static Task<Dictionary<string, string>> TiposMovAsync(string connectionString) =>
        Task.FromResult(new Dictionary<string, string>(DispmagFormato.Tipos));

    public static async Task<List<MovimientoDeArchivo>> MovimientosPorLoteAsync(string connectionString, List<long> lotes)
    {
        await using var db = new SqlConnection(connectionString);
        return (await db.QueryAsync<MovimientoDeArchivo>(@"SELECT m.Id, m.TipoMovimiento, m.Nss, m.ApellidoPaterno, m.ApellidoMaterno,
                   m.Nombre, m.Curp, m.ClaveTrabajador, m.FechaMovimiento AS Fecha, m.Sbc, a.FechaGeneracion AS Generado
              FROM MovimientosImss m JOIN ArchivoImss a ON a.Id = m.ArchivoId
             WHERE a.LoteIdse IN @lotes ORDER BY m.Id", new { lotes })).ToList();
    }

    /// <summary>
    /// BETWEEN includes both ends.
    /// </summary>
    public static async Task<List<MovimientoDeArchivo>> MovimientosPorRangoGeneradoAsync(string connectionString, DateTime desde, DateTime hasta)
    {
        await using var db = new SqlConnection(connectionString);
        return (await db.QueryAsync<MovimientoDeArchivo>(@"SELECT " + ColumnasMovimiento + @"
              FROM MovimientosImss WHERE FechaMovimiento BETWEEN @desde AND @hasta ORDER BY FechaMovimiento, Id",
            new { desde, hasta })).ToList();
    }

    /// <summary>El contenido del archivo generado (el que se sube a IDSE).</summary>
    public static async Task<byte[]?> ObtenerXlsxIdseAsync(string connectionString, int id)
    {
        // Returns null when there is no record, when the path is empty or when the file is gone
        // from disk.
        var arc = await ObtenerAsync(connectionString, id);
        return arc?.Fichero is { Length: > 0 } f && File.Exists(f) ? await File.ReadAllBytesAsync(f) : null;
    }

    /// <summary>Lee el .sua y lo cruza con lo presentado (MovimientosImssService.CruzarSuaYGuardarAsync).</summary>
    public static async Task<ResultadoCruceDispmagSua> GenerarYCruzarSuaAsync(string connectionString, string empresa, string rutaSua,
        byte[]? patron, string usuario, string? ip)
    {
        // The empresa, rutaSua, patron and ip arguments are not used. Any failure throws
        // InvalidOperationException with the error text.
        var (ok, error, cruce, sua) = await MovimientosImssService.CruzarSuaYGuardarAsync(connectionString, NullLogger.Instance, usuario);
        if (!ok || cruce is null || sua is null) throw new InvalidOperationException(error ?? "No se pudo leer el SUA.");
        return new ResultadoCruceDispmagSua
        {
            Movimientos = cruce.Comparados,
            Diferencias = cruce.SinPresentar.Count + cruce.SoloImss.Count + cruce.EnviadosFaltaSua.Count,
            RpAg = sua.RegistroPatronal,
            EmpleadosSucursal = cruce.ActivosSua,
            MovEnSuaSinEmpleadoBd = cruce.SinPresentar.Count
        };
    }
}

public sealed record AcuseIdse(int DispmagId, long Lote, string Texto);

public sealed class ResultadoEnsayoIdse
{
    public string Archivo { get; set; } = "";
    public int Total { get; set; }
    public int Aceptados { get; set; }
    public int Observados { get; set; }
    public List<string> Errores { get; } = new();
    public AcuseIdse? Acuse { get; set; }
    /// <summary>
    /// A file with zero movements returns with no errors but still not Ok, because Total is 0.
    /// </summary>
    public bool Ok => Errores.Count == 0 && Total > 0;
}

public sealed class ResultadoPresentacionIdse
{
    public bool Ok { get; set; }
    /// <summary>
    /// Stays OK unless Falla sets a failure status.
    /// </summary>
    public HttpStatusCode HttpStatus { get; set; } = HttpStatusCode.OK;
    public string? Error { get; set; }
    public Exception? Exception { get; set; }
    public List<AcuseIdse> Acuses { get; } = new();
    public string? Resultado { get; set; }
}

/// <summary>Ensayo, presentación y acuses de una DISPMAG en IDSE, con la e.firma de la empresa.</summary>
public static class IdseValidacionService
{
    /// <summary>
    /// Checks run in order: file row, movement count, the archived bytes, the e.firma, then the
    /// presentation. The first failure returns with a single error.
    /// </summary>
    public static async Task<ResultadoEnsayoIdse> EnsayarAsync(string connectionString, int id, Func<int, Task<byte[]?>> obtenerArchivo)
    {
        var res = new ResultadoEnsayoIdse();
        await using var db = new SqlConnection(connectionString);
        var (ruta, nombre, _, _) = await MovimientosImssDatos.ParaPresentarAsync(db, id);
        if (ruta is null) { res.Errores.Add("El archivo no existe."); return res; }
        res.Archivo = nombre;
        res.Total = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM MovimientosImss WHERE ArchivoId = @id", new { id });
        if (res.Total == 0) return res;
        // The callback has the same shape as MovimientosService.ObtenerXlsxIdseAsync; a null or
        // empty result stops the run.
        if (await obtenerArchivo(id) is not { Length: > 0 }) { res.Errores.Add("El archivo generado ya no está disponible."); return res; }
        var fiel = await IdseEmisionService.LeerFielAsync(connectionString, NullLogger.Instance);
        if (!fiel.Ok) { res.Errores.Add(fiel.Mensaje ?? "No hay e.firma."); return res; }
        // Passes true as the last argument, the same value PresentarEnLineaMultipatronAsync passes
        // when it is not confirmed.
        var r = await IdseEmisionService.PresentarDispmagAsync(ruta, NullLogger.Instance, fiel.Rfc ?? "", "", default, true);
        if (!r.Ok) { res.Errores.Add(r.Mensaje); return res; }
        // On success every movement counts as accepted, and Observados stays 0.
        res.Aceptados = res.Total;
        // An acuse is attached only when the returned lot parses as a long.
        if (long.TryParse(r.Lote, out var lote)) res.Acuse = new AcuseIdse(id, lote, r.Acuse);
        return res;
    }

    /// <summary>Consulta en IDSE el acuse de cada lote y guarda los que encuentra junto al archivo.</summary>
    public static async Task<List<AcuseIdse>> ConsultarAcusesLoteAsync(string connectionString, List<long> lotes, int dispMagId)
    {
        // Without an e.firma it returns an empty list without opening the database. A lot is
        // skipped when its query fails, when its acuse is empty or when the file has no path.
        // Exceptions are not caught.
        var guardados = new List<AcuseIdse>();
        var fiel = await IdseEmisionService.LeerFielAsync(connectionString, NullLogger.Instance);
        if (!fiel.Ok) return guardados;
        await using var db = new SqlConnection(connectionString);
        var (ruta, _, _, _) = await MovimientosImssDatos.ParaPresentarAsync(db, dispMagId);
        foreach (var lote in lotes)
        {
            var (ok, _, acuse) = await IdseEmisionService.AcuseLoteAsync(fiel.Rfc ?? "", NullLogger.Instance, lote, default);
            if (!ok || string.IsNullOrEmpty(acuse) || ruta is null) continue;
            // Lot 123 gives "<ruta>.acuse123.html", next to the file.
            var rutaAcuse = $"{ruta}.acuse{lote}.html";
            await File.WriteAllTextAsync(rutaAcuse, acuse, Encoding.UTF8);
            // The path is stored for each lot saved, so the row ends up pointing to the last one.
            await MovimientosImssDatos.GuardarRutaAcuseAsync(db, dispMagId, rutaAcuse);
            guardados.Add(new AcuseIdse(dispMagId, lote, acuse));
        }
        return guardados;
    }

    /// <summary>Presenta el archivo en IDSE (sin confirmar: presentación previa; confirmado: firma y cierre).</summary>
    public static async Task<ResultadoPresentacionIdse> PresentarEnLineaMultipatronAsync(string connectionString, int id, bool confirmado,
        string usuario, string? ip)
    {
        // Each failure gets its own status: 404 when the file is missing, 400 without an e.firma,
        // 503 when the portal fails, and 500 for any exception, which is also kept in Exception.
        var res = new ResultadoPresentacionIdse();
        try
        {
            await using var db = new SqlConnection(connectionString);
            var (ruta, _, _, _) = await MovimientosImssDatos.ParaPresentarAsync(db, id);
            if (ruta is null) return Falla(res, HttpStatusCode.NotFound, "El archivo no existe.");
            var fiel = await IdseEmisionService.LeerFielAsync(connectionString, NullLogger.Instance);
            if (!fiel.Ok) return Falla(res, HttpStatusCode.BadRequest, fiel.Mensaje ?? "No hay e.firma.");
            // confirmado is inverted into the last argument, and Resultado below records which
            // mode was used.
            var r = await IdseEmisionService.PresentarDispmagAsync(ruta, NullLogger.Instance, fiel.Rfc ?? "", usuario, default, !confirmado);
            if (!r.Ok) return Falla(res, HttpStatusCode.ServiceUnavailable, r.Mensaje);
            if (long.TryParse(r.Lote, out var lote)) res.Acuses.Add(new AcuseIdse(id, lote, r.Acuse));
            res.Ok = true;
            res.Resultado = confirmado ? "CONFIRMADO" : "PREVIO";
            return res;
        }
        catch (Exception ex)
        {
            res.Exception = ex;
            return Falla(res, HttpStatusCode.InternalServerError, "No se pudo presentar el archivo en IDSE.");
        }
    }

    /// <summary>
    /// Changes and returns the same object, so each failure path is a single return.
    /// </summary>
    private static ResultadoPresentacionIdse Falla(ResultadoPresentacionIdse res, HttpStatusCode estado, string error)
    {
        res.Ok = false;
        res.HttpStatus = estado;
        res.Error = error;
        return res;
    }
}

/// <summary>Registro de los acuses de una presentación confirmada.</summary>
public static class MovimientosAcusesService
{
    /// <summary>
    /// Each acuse gets its own write with no transaction, so a failure midway keeps the ones
    /// already saved and propagates. On success it always returns true, and an empty list gives
    /// (true, empty).
    /// </summary>
    public static async Task<(bool Ok, List<string> Mensajes)> RegistrarYCancelarSiClaveAsync(string connectionString, List<AcuseIdse> acuses,
        string usuario, string? ip)
    {
        var mensajes = new List<string>();
        await using var db = new SqlConnection(connectionString);
        foreach (var a in acuses)
        {
            // Marks the file "Presentado" with its lot and acuse text before logging it.
            await MovimientosImssDatos.GuardarResultadoEnvioAsync(db, a.DispmagId, "Presentado", a.Lote, a.Texto);
            await Bitacora.RegistrarAsync(db, usuario, "DispmagPresentado", $"Archivo {a.DispmagId}, lote {a.Lote}", ip, null);
            mensajes.Add($"Lote {a.Lote} registrado.");
        }
        return (true, mensajes);
    }
}

/// <summary>Configuración de un módulo (claves "modulo.clave" de INT_CONFIG).</summary>
public sealed class ConfiguracionModulo
{
    private readonly Dictionary<string, byte[]> _valores;
    public ConfiguracionModulo(Dictionary<string, byte[]> valores) => _valores = valores;
    /// <summary>
    /// Keys are stored without the module prefix; a missing key gives null.
    /// </summary>
    public byte[]? TryGetBlob(string clave) => _valores.TryGetValue(clave, out var v) ? v : null;
}

public sealed record DatosImssPatron(string RegistroPatronal);

/// <summary>Ajustes por módulo de la empresa en INT_CONFIG: "modulo.clave" = base64 de los bytes del valor.</summary>
public static class NominaEmpresaModuloConfigService
{
    /// <summary>
    /// Matches keys that start with "modulo." and strips that prefix, so
    /// "sua.DispmagRegistroPatronal" becomes "DispmagRegistroPatronal". Null values are dropped,
    /// and no remaining key returns null rather than an empty config. A value that is not base64
    /// throws FormatException.
    /// </summary>
    public static async Task<ConfiguracionModulo?> ObtenerAsync(string connectionString, string modulo)
    {
        await using var db = new SqlConnection(connectionString);
        var filas = await db.QueryAsync<(string Clave, string? Valor)>(
            "SELECT cfg_key, cfg_value FROM dbo.INT_CONFIG WHERE cfg_key LIKE @p", new { p = modulo + ".%" });
        var valores = filas.Where(f => f.Valor is not null)
            .ToDictionary(f => f.Clave[(modulo.Length + 1)..], f => Convert.FromBase64String(f.Valor!));
        return valores.Count == 0 ? null : new ConfiguracionModulo(valores);
    }

    /// <summary>
    /// Wrapper for one key, so it uses the same transaction and log entry.
    /// </summary>
    public static Task GuardarBlobAsync(string connectionString, string modulo, string empresa, string area, string clave,
        object? valor, string usuario, string? ip) =>
        GuardarBlobsAsync(connectionString, modulo, empresa, area, new Dictionary<string, object?> { [clave] = valor }, usuario, ip);

    /// <summary>Guarda cada valor (null lo quita) y deja constancia en la bitácora.</summary>
    public static async Task GuardarBlobsAsync(string connectionString, string modulo, string empresa, string area,
        Dictionary<string, object?> valores, string usuario, string? ip)
    {
        await using var db = new SqlConnection(connectionString);
        await db.OpenAsync();
        // All keys and the log entry commit together, or none does.
        await using var tx = (SqlTransaction)await db.BeginTransactionAsync();
        foreach (var (clave, valor) in valores)
        {
            var k = modulo + "." + clave;
            if (valor is null)
                await db.ExecuteAsync("DELETE FROM dbo.INT_CONFIG WHERE cfg_key = @k", new { k }, tx);
            else
                await IntConfig.GuardarAsync(db, k, Convert.ToBase64String(Bytes(valor)), tx);
        }
        // Keys are listed with their prefix, so empresa E, area A and key ruta give "E/A:
        // sua.ruta".
        await Bitacora.RegistrarAsync(db, usuario, "ConfigModulo", $"{empresa}/{area}: {string.Join(", ", valores.Keys.Select(c => modulo + "." + c))}", ip, tx);
        await tx.CommitAsync();
    }

    /// <summary>
    /// Byte arrays pass through unchanged. Numbers and other formattables use the invariant
    /// culture, so 1.5m is always "1.5". Anything else uses ToString.
    /// </summary>
    private static byte[] Bytes(object valor) => valor switch
    {
        byte[] b => b,
        IFormattable f => Encoding.UTF8.GetBytes(f.ToString(null, System.Globalization.CultureInfo.InvariantCulture)),
        _ => Encoding.UTF8.GetBytes(valor.ToString() ?? "")
    };

    /// <summary>La sección "sua" de la configuración JSON de un patrón, o null.</summary>
    public static JsonElement? LeerSua(string? configJson)
    {
        // Blank input gives null; invalid JSON throws JsonException.
        if (string.IsNullOrWhiteSpace(configJson)) return null;
        using var doc = JsonDocument.Parse(configJson);
        // Clone is needed because doc is disposed when the method returns, and the element would
        // be unusable without it.
        return doc.RootElement.TryGetProperty("sua", out var s) ? s.Clone() : null;
    }

    /// <summary>
    /// Gives an empty registro when the section is null, is not an object or lacks
    /// registroPatronal. A non-string value keeps its raw JSON text.
    /// </summary>
    public static DatosImssPatron ParsearDatosImss(JsonElement? sua) =>
        new(sua is { ValueKind: JsonValueKind.Object } s && s.TryGetProperty("registroPatronal", out var rp) ? rp.ToString() : "");
}

/// <summary>Archivos de la e.firma que se suben.</summary>
public static class RhFirmaService
{
    /// <summary>Nombre del archivo sin la carpeta que algunos navegadores mandan.</summary>
    public static string NombreOriginal(string? nombre) => Path.GetFileName((nombre ?? "").Replace('\\', '/'));

    /// <summary>Solo la llave privada .key de la e.firma.</summary>
    public static bool EsKeyImportable(string nombre) => nombre.EndsWith(".key", StringComparison.OrdinalIgnoreCase);
}

/// <summary>
/// Catálogo de tipos de carga del registro de archivos: su tabla no está en el código fuente, así que
/// responde 0 (solo para compilar).
/// </summary>
public static class TipoCargaService
{
    /// <summary>
    /// Returns 0 for any key, without touching the connection.
    /// </summary>
    public static Task<int> GetIdPorClaveAsync(SqlConnection db, string clave) => Task.FromResult(0);
}
