/*
 * Manages the license lifecycle on top of the CRM database through Dapper: renewals, automatic
 * extensions from collected invoices, client transfers, status changes, invoice linking,
 * certificate uploads and revenue counts. Each public method opens its own connection from the
 * injected context, and the write paths run inside one transaction per call, which they commit on
 * success and roll back on exceptions. Every change that alters a license also appends a row to
 * LICENCIA_MOVIMIENTO, which ListarMovimientosAsync reads back newest first. MesesDeCiclo and
 * Trunc are small shared helpers used while building those log rows.
 */
using System.Data;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;

public class LicenciasAvanzadoService : ILicenciasAvanzadoService
{
    /// <summary>
    /// Supplies a fresh connection to each method; no connection or transaction is kept between
    /// calls.
    /// </summary>
    private readonly ICrmDbContext _db;
    private readonly ILogger<LicenciasAvanzadoService> _log;

    public LicenciasAvanzadoService(ICrmDbContext db, ILogger<LicenciasAvanzadoService> log)
    {
        _db = db;
        _log = log;
    }

    // ── 15.1 Bitácora ─────────────────────────────────────────────────────
    internal static Task InsertMovimientoAsync(IDbConnection c, int idLicencia, IDbTransaction tx) =>
        c.ExecuteAsync(@"INSERT INTO dbo.LICENCIA_MOVIMIENTO
                                (ID_LICENCIA, FECHA, TIPO, ESTATUS_ANTERIOR, ESTATUS_NUEVO, MESES, NOTAS, USUARIO)
                         SELECT l.ID, GETDATE(), 'Alta', NULL, l.ESTATUS, l.MESES,
                                'Licencia registrada en el sistema', COALESCE(l.CREADO_POR, '')
                         FROM dbo.LICENCIA l WHERE l.ID = @id;",
            new { id = idLicencia }, tx);

    /// <summary>
    /// Maps a billing-cycle name to months, ignoring surrounding spaces and case: " trimestral "
    /// becomes "TRIMESTRAL" and returns 3. Null, empty or unknown names return null so callers can
    /// fall back to another source.
    /// </summary>
    internal static int? MesesDeCiclo(string? ciclo)
    {
        var x = (ciclo ?? "").Trim().ToUpperInvariant();
        return x switch
        {
            "MENSUAL" => 1,
            "BIMENSUAL" => 2,
            "TRIMESTRAL" => 3,
            "SEMESTRAL" => 6,
            "ANUAL" => 12,
            "BIENAL" or "BIANUAL" => 24,
            _ => null
        };
    }

    public async Task<IEnumerable<LicenciaMovimientoDto>> ListarMovimientosAsync(int idLicencia)
    {
        using var c = _db.OpenConnection();
        // Ties on FECHA are broken by ID descending, so rows inserted in the same instant still
        // list newest first.
        return await c.QueryAsync<LicenciaMovimientoDto>(
            @"SELECT * FROM dbo.LICENCIA_MOVIMIENTO WHERE ID_LICENCIA = @id ORDER BY FECHA DESC, ID DESC;",
            new { id = idLicencia });
    }

    public async Task<int> RenovarAsync(int idLicencia, RenovarLicenciaReq req, string? usuario)
    {
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            // Reads the license together with its product, and with its quote through a LEFT JOIN
            // so licenses without a quote still return a row. The expiry is FECHA_VENCIMIENTO, or
            // FECHA_FIN when that is null.
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(
                @"SELECT l.ID, l.NUMERO_LICENCIA, l.ESTATUS,
                         p.IdEmpresaOrigen,
                         cot.ID_EMPRESA_CLIENTE AS IdEmpresaCliente,
                         COALESCE(l.FECHA_VENCIMIENTO, l.FECHA_FIN) AS FechaVenc,
                         l.MESES
                  FROM dbo.LICENCIA l INNER JOIN dbo.Productos p ON p.Id = l.ID_PRODUCTO
                       LEFT  JOIN dbo.COTIZACION cot ON cot.ID = l.ID_COTIZACION
                  WHERE l.ID = @id;",
                new { id = idLicencia }, tx);

            if (row is null) throw new ArgumentException("Licencia no encontrada.");
            var estatusActual = (string?)row.ESTATUS ?? "";
            // The cancelled check trims and upper-cases the value, so "cancelada " is rejected
            // too.
            if (estatusActual.Trim().ToUpperInvariant() == "CANCELADA")
                throw new ArgumentException("La licencia está cancelada y no se puede renovar.");
            // Only licenses that are neither cancelled nor already 'Vigente' get past these
            // checks.
            if (await c.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.LICENCIA WHERE ID = @id AND ESTATUS = 'Vigente';",
                new { id = idLicencia }, tx) > 0)
                throw new InvalidOperationException("La licencia ya está Vigente; no requiere renovación.");

            // An absent MesesExtras defaults to 12; explicit values outside 1..60, including 0,
            // are rejected.
            int meses = req.MesesExtras ?? 12;
            if (meses < 1 || meses > 60) throw new ArgumentException("Meses a extender debe estar entre 1 y 60.");

            DateTime fechaVenc = (DateTime?)row.FechaVenc ?? DateTime.Today;
            // A past expiry restarts the count from today, so renewing a license that expired two
            // months ago for 12 months yields today plus 12 months. A future expiry is extended
            // from that date, so remaining time is kept.
            DateTime nuevaFechaVenc = fechaVenc < DateTime.Today ? DateTime.Today.AddMonths(meses) : fechaVenc.AddMonths(meses);
            // The previous expiry is captured as text before the update, so the log row can record
            // the value being replaced.
            var fechaVencStr = fechaVenc.ToString("yyyy-MM-dd");

            await c.ExecuteAsync(
                @"UPDATE dbo.LICENCIA
                  SET ESTATUS = 'Vigente', FECHA_VENCIMIENTO = @v,
                      COSTO_RENOVACION = COALESCE(@costo, COSTO_RENOVACION), FECHA_MODIF = GETDATE()
                  WHERE ID = @id;",
                new { id = idLicencia, v = nuevaFechaVenc, costo = req.CostoRenovacion }, tx);

            await InsertMovimientoAsync(c, idLicencia, tx);

            // SCOPE_IDENTITY returns the ID of the 'Renovación' row just inserted, and the method
            // returns that ID to the caller.
            var idMovimiento = await c.ExecuteScalarAsync<int>(
                @"INSERT INTO dbo.LICENCIA_MOVIMIENTO
                        (ID_LICENCIA, FECHA, TIPO, FECHA_VENC_ANTERIOR, FECHA_VENC_NUEVA, NOTAS, USUARIO)
                  VALUES (@id, GETDATE(), 'Renovación', @va, @vn, @d, @u);
                  SELECT CAST(SCOPE_IDENTITY() AS int);",
                new
                {
                    id = idLicencia,
                    va = fechaVencStr,
                    vn = nuevaFechaVenc.ToString("yyyy-MM-dd"),
                    d = Trunc($"Extendida {meses} meses. Nuevo COSTO_RENOVACION = {(req.CostoRenovacion?.ToString("F2") ?? "no cambia")}. {req.Notas ?? ""}", 500),
                    u = usuario
                }, tx);

            tx.Commit();
            return idMovimiento;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// Returns "" for null or empty input, the string unchanged when it fits, otherwise its first
    /// max characters: ("abcdef", 3) gives "abc".
    /// </summary>
    internal static string Trunc(string? s, int max) => string.IsNullOrEmpty(s) ? "" : (s!.Length <= max ? s! : s![..max]);

    public async Task<int> RegistrarFacturaAsync(IReadOnlyCollection<int> idsLicencia, int idCotizacion, string folioCotizacion, int lorlerelDocumentId, string folioFactura, string empresaLorlerel)
    {
        // A null or empty collection returns 0 without opening a connection.
        if (idsLicencia == null || idsLicencia.Count == 0) return 0;
        using var c = _db.OpenConnection();
        int n = 0;
        // Duplicates are removed first, so each license is updated once. No transaction is used,
        // so each UPDATE stands on its own, and IDs that match no license add 0 to the returned
        // count of affected rows.
        foreach (var id in idsLicencia.Distinct())
            n += await c.ExecuteAsync(@"UPDATE dbo.LICENCIA SET ID_COTIZACION = @idCot, NUM_COTIZACION = @folioCot,
                                               LORLEREL_DOC_ID = @doc, NUM_FACTURA = @folio, EMPRESA_LORLEREL = @empresa
                                         WHERE ID = @lic;",
                new { lic = id, idCot = idCotizacion, folioCot = folioCotizacion, doc = lorlerelDocumentId, folio = folioFactura, empresa = empresaLorlerel });
        return n;
    }

    // Extensión automática (CobranzaJob) cuando una factura vencida del cliente se cobra: extiende la vigencia
    // de la licencia `meses`, pone estatus=Vigente y deja trazado el cobro con bitácora. Idempotente por factura.
    public async Task<bool> ExtenderPorFacturaAsync(int idLicencia, int meses, string? referenciaFactura, string? usuario)
    {
        var fac = (referenciaFactura ?? "").Trim();
        if (idLicencia <= 0 || fac.Length == 0) { _log.LogWarning("ExtenderPorFactura omitido: licencia={Id} fac vacío={Fac}", idLicencia, fac.Length == 0); return false; }
        // The reference is trimmed and cut to 30 characters before it goes into the marker, so the
        // same invoice always produces the same marker text.
        fac = Trunc(fac, 30);
        // The '#' ends the marker so a prefix search for invoice "F-12" does not also match an
        // earlier "F-123": "…F-12#" and "…F-123#" differ at that character.
        const string miTag = "auto:CobranzaJob:"; var marca = miTag + fac + "#";
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(@"SELECT l.ESTATUS, l.CICLO, l.MESES, p.CICLO AS CicloProducto,
                         COALESCE(l.FECHA_VENCIMIENTO, l.FECHA_FIN) AS FechaVenc
                  FROM dbo.LICENCIA l LEFT JOIN dbo.Productos p ON p.Id = l.ID_PRODUCTO
                  WHERE l.ID = @id;",
                new { id = idLicencia }, tx);
            // Each early exit rolls back explicitly and returns false instead of throwing, so a
            // batch caller can go on to the next invoice.
            if (row is null) {
                tx.Rollback();
                _log.LogWarning("ExtenderPorFactura Licencia {Id} Factura {Fac}: licencia no encontrada.", idLicencia, fac);
                return false;
            }
            if (((string?)row.ESTATUS ?? "").Trim().ToUpperInvariant() == "CANCELADA") {
                tx.Rollback();
                _log.LogWarning("ExtenderPorFactura Licencia {Id} Factura {Fac}: omitida: la licencia está cancelada.",
                    idLicencia, fac);
                return false;
            }
            // Idempotence check: any earlier log row for this license whose NOTAS starts with the
            // marker means the invoice was already applied, and the call returns false.
            if (await c.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM dbo.LICENCIA_MOVIMIENTO WHERE ID_LICENCIA = @id AND NOTAS LIKE @m + '%';",
                new { id = idLicencia, m = marca }, tx) > 0) { tx.Rollback(); _log.LogInformation("ExtenderPorFactura Licencia {Id} Factura {Fac}: ya aplicada antes, se omite.", idLicencia, fac); return false; }
            if (meses <= 0)
            {
                string? ciclo = (string?)row.CICLO;
                int? mesesLicencia = (int?)row.MESES;
                string? cicloProducto = (string?)row.CicloProducto;
                // Fallback order is the license's own CICLO, then its MESES if positive, then the
                // product's CICLO, then 12. For example, with no license cycle, MESES 0 and
                // product cycle "SEMESTRAL", the extension is 6 months.
                meses = MesesDeCiclo(ciclo) ?? (mesesLicencia is > 0 ? mesesLicencia.Value : MesesDeCiclo(cicloProducto) ?? 12);
            }
            // Only the upper bound is capped; any positive value up to 60 passes through
            // unchanged.
            if (meses > 60) meses = 60;
            DateTime? cur = (DateTime?)row.FechaVenc;
            // Extends from the later of the current expiry date and today, so an expired license
            // starts counting from today.
            DateTime baseD = cur.HasValue && cur.Value.Date > DateTime.Today ? cur.Value.Date : DateTime.Today;
            DateTime nueva = baseD.AddMonths(meses);
            await c.ExecuteAsync(@"UPDATE dbo.LICENCIA SET ESTATUS = 'Vigente', FECHA_VENCIMIENTO = @v, FECHA_MODIF = GETDATE() WHERE ID = @id;",
                new { id = idLicencia, v = nueva }, tx);
            await InsertMovimientoAsync(c, idLicencia, tx);
            await c.ExecuteAsync(@"INSERT INTO dbo.LICENCIA_MOVIMIENTO (ID_LICENCIA, FECHA, TIPO, FECHA_VENC_ANTERIOR, FECHA_VENC_NUEVA, NOTAS, USUARIO)
                VALUES (@id, GETDATE(), 'Renovación', @va, @vn, @d, @u);",
                new
                {
                    id = idLicencia,
                    va = cur.HasValue ? cur.Value.ToString("yyyy-MM-dd") : "NULL",
                    vn = nueva.ToString("yyyy-MM-dd"),
                    d = Trunc(marca + $": factura cobrada. Extiende {meses} meses.", 500),
                    u = Trunc(string.IsNullOrWhiteSpace(usuario) ? "sistema" : usuario, 100)
                }, tx);
            tx.Commit();
            _log.LogInformation("ExtenderPorFactura Licencia {Id}: extendida {Meses} meses por factura {Fac}, nueva vigencia {Nueva}.",
                idLicencia, meses, fac, nueva);
            return true;
        }
        catch
        {
            // The rollback is wrapped so an error during rollback cannot replace the original
            // exception that is rethrown.
            try { tx.Rollback(); } catch { }
            throw;
        }
    }

    // ── 15.5 Catálogo de productos-licencia ───────────────────────────────
    public async Task<IEnumerable<LicenciaProductoCatalogoDto>> ListarCatalogoAsync(bool soloActivos)
    {
        using var c = _db.OpenConnection();
        // With @solo = 0 all entries are returned; active ones are listed first, then ordered by
        // name.
        const string sql = @"SELECT Id, IdProductoOrigen, Nombre, Clave, Notas, Activo FROM dbo.LICENCIA_PRODUCTO"
                         + @" WHERE (@solo = 0 OR Activo = 1) ORDER BY Activo DESC, Nombre;";
        return await c.QueryAsync<LicenciaProductoCatalogoDto>(sql, new { solo = soloActivos ? 1 : 0 });
    }

    // ── 15.6 Transferencias entre empresas + bitácora ─────────────────────
    public async Task<int> TransferirClienteAsync(int idLicencia, TransferirLicenciaReq req, string? usuario)
    {
        // Rejected before any database work, so a non-positive ID never opens a connection.
        if (req.IdEmpresaDestino <= 0)
            throw new ArgumentException("Empresa destino inválida.");

        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            var row = await c.QueryFirstOrDefaultAsync<dynamic>(
                @"SELECT l.ID, l.ID_EMPRESA_CLIENTE AS IdEmpresaCliente
                  FROM dbo.LICENCIA l
                  WHERE l.ID = @id;",
                new { id = idLicencia }, tx);

            if (row is null) throw new ArgumentException("Licencia no encontrada.");
            int? origen = (int?)row.IdEmpresaCliente;
            // A license with no current client has origen null, which never equals the
            // destination, so it can be transferred.
            if (origen == req.IdEmpresaDestino)
                throw new InvalidOperationException("La empresa destino es la misma que la actual.");

            var destino = await c.QueryFirstOrDefaultAsync<dynamic>(
                @"SELECT RazonSocial FROM dbo.PROSPECTO WHERE ID = @id;", new { id = req.IdEmpresaDestino }, tx);
            if (destino is null) throw new ArgumentException("Empresa destino no existe en PROSPECTO.");

            // The origin's business name is looked up only when there is an origin ID; it is null
            // when there is none or the prospect row is missing.
            string? eOrigen = origen.HasValue
                ? await c.ExecuteScalarAsync<string?>(
                    @"SELECT RazonSocial FROM dbo.PROSPECTO WHERE ID = @id;", new { id = origen.Value }, tx)
                : null;

            // UPDATE + INSERT atómicos: ambos en la misma transacción.
            await c.ExecuteAsync(
                @"UPDATE dbo.LICENCIA
                  SET ID_EMPRESA_CLIENTE = @nuevo, FECHA_MODIF = GETDATE()
                  WHERE ID = @id;",
                new { id = idLicencia, nuevo = req.IdEmpresaDestino }, tx);

            string eDestino = (string)destino.RazonSocial;
            var notasMov = "Transferida a " + eDestino + "." +
                           (string.IsNullOrWhiteSpace(req.Motivo) ? "" : " Motivo: " + req.Motivo);

            var idMovimiento = await c.ExecuteScalarAsync<int>(
                @"INSERT INTO dbo.LICENCIA_MOVIMIENTO
                        (ID_LICENCIA, FECHA, TIPO, ID_EMPRESA_ORIGEN, ID_EMPRESA_DESTINO, ESTATUS_ANTERIOR, ESTATUS_NUEVO, NOTAS, USUARIO)
                  VALUES (@id, GETDATE(), 'Transferencia', @origen, @destino, @va, @vn, @d, @u);
                  SELECT CAST(SCOPE_IDENTITY() AS int);",
                new
                {
                    id      = idLicencia,
                    origen,
                    destino = req.IdEmpresaDestino,
                    va      = eOrigen ?? origen?.ToString() ?? "NULL",
                    vn      = eDestino,
                    d       = notasMov,
                    u       = usuario
                }, tx);

            tx.Commit();
            return idMovimiento;
        }
        catch { tx.Rollback(); throw; }
    }

    public async Task CambiarEstatusAsync(int idLicencia, string nuevoEstatus, string? motivo, string? usuario)
    {
        var permitidos = LicenciasRepository.EstatusAprobados;
        var nuevo = nuevoEstatus?.Trim() ?? "";
        // Array.IndexOf uses ordinary string equality, so the trimmed value must match an allowed
        // status exactly, including case.
        if (Array.IndexOf(permitidos, nuevo) < 0)
            throw new ArgumentException("Estatus inválido. Valores permitidos: " + string.Join(", ", permitidos));

        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            var estatusAnterior = (string?)await c.QueryFirstOrDefaultAsync<string?>(
                @"SELECT ESTATUS FROM dbo.LICENCIA WHERE ID = @id;",
                new { id = idLicencia }, tx);

            if (estatusAnterior is null) throw new ArgumentException("Licencia no encontrada.");
            // Setting the status it already has, compared case-insensitively, commits with no
            // update and no log row.
            if (string.Equals(estatusAnterior, nuevo, StringComparison.OrdinalIgnoreCase)) { tx.Commit(); return; }

            await c.ExecuteAsync(
                @"UPDATE dbo.LICENCIA SET ESTATUS = @e, FECHA_MODIF = GETDATE() WHERE ID = @id;",
                new { id = idLicencia, e = nuevo }, tx);

            // The note reads "previous -> new", followed by ". reason" only when a reason was
            // given.
            var notas = $"{estatusAnterior} -> {nuevo}{(string.IsNullOrWhiteSpace(motivo) ? "" : ". " + motivo)}";
            await c.ExecuteAsync(
                @"INSERT INTO dbo.LICENCIA_MOVIMIENTO
                        (ID_LICENCIA, FECHA, TIPO, ESTATUS_ANTERIOR, ESTATUS_NUEVO, NOTAS, USUARIO)
                  VALUES (@id, GETDATE(), 'Cambio de estatus', @va, @vn, @d, @u);",
                new { id = idLicencia, va = estatusAnterior, vn = nuevo, d = notas, u = usuario }, tx);

            tx.Commit();
        }
        catch
        {
            tx.Rollback();
            throw;
        }
    }

    // ── 16.5 Ingresos proyectados ─────────────────────────────────────────
    public async Task<IngresosLicenciasDto> IngresosProyectadosAsync(string? empOrigen = null)
    {
        // The date window runs from the first day of the current month up to, but not including,
        // the first day twelve months later. The second count below uses only the status and
        // origin filters, with no date window. A null empOrigen applies no origin filter.
        var where = "WHERE ESTATUS IN ('Vigente','Por vencer')" +
                   " AND COALESCE(FECHA_VENCIMIENTO, FECHA_FIN) >= DATEADD(month, 0, DATEFROMPARTS(YEAR(GETDATE()), MONTH(GETDATE()), 1))" +
                   " AND COALESCE(FECHA_VENCIMIENTO, FECHA_FIN) < DATEADD(month, 12, DATEFROMPARTS(YEAR(GETDATE()), MONTH(GETDATE()), 1))" +
                   " AND (@empOrigen IS NULL OR EMPRESA_ORIGEN = @empOrigen)";
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<IngresosLicenciasDto>($@"
SELECT
    (SELECT COUNT(*) FROM dbo.LICENCIA {where}) AS TotalLicenciasPorVencer,
    (SELECT COUNT(*) FROM dbo.LICENCIA WHERE ESTATUS IN ('Vigente','Por vencer') AND (@empOrigen IS NULL OR EMPRESA_ORIGEN = @empOrigen)) AS TotalVigentesOPorVencer
;", new { empOrigen }) ?? new IngresosLicenciasDto();
    }

    // ── 16.6 Subir certificado .p12/.key ──────────────────────────────────
    private static readonly string DirCertEnv = @"C:\inetpub\wwwroot\EnlaceSuite\wwwroot\imagenes\licencias";
    /// <summary>
    /// Allowed extensions, all lowercase; the uploaded name's extension is lowercased before
    /// comparison, so "CERT.P12" is accepted.
    /// </summary>
    private static readonly string[] ExtPermit2 = { ".p12", ".key", ".cer", ".der", ".crt", ".pdf", ".zip" };

    public async Task<string> SubirCertificadoAsync(int idLicencia, Stream contenido, string nombreArchivo, string? usuario)
    {
        var ext = (Path.GetExtension(nombreArchivo) ?? "").ToLowerInvariant();
        if (Array.IndexOf(ExtPermit2, ext) < 0)
            throw new ArgumentException("Formato no permitido. Use: " + string.Join(", ", ExtPermit2));

        if (!Directory.Exists(DirCertEnv)) Directory.CreateDirectory(DirCertEnv);

        // The file name joins the license ID, a local timestamp and 32 random lowercase hex
        // characters, so two uploads in the same second still get different names.
        var token = RandomNumberGenerator.GetHexString(32, true);
        var nombre = $"lic_{idLicencia}_{DateTime.Now:yyyyMMdd-HHmmss}_{token}{ext}";
        var ruta = Path.Combine(DirCertEnv, nombre);
        // The file is written and closed before any database call. The following statements run
        // without a transaction, so a database error leaves the file on disk.
        using (var fs = File.Create(ruta)) await contenido.CopyToAsync(fs);

        using var c = _db.OpenConnection();
        await c.ExecuteAsync(
            @"UPDATE dbo.LICENCIA SET LICENCIA_URL = @r, FECHA_MODIF = GETDATE() WHERE ID = @id;",
            new { id = idLicencia, r = ruta }, null);
        await c.ExecuteAsync(
            @"INSERT INTO dbo.LICENCIA_MOVIMIENTO (ID_LICENCIA, FECHA, TIPO, ARCHIVO, NOTAS, USUARIO)
              VALUES (@id, GETDATE(), 'Documento', @v, @d, @u);",
            new
            {
                id = idLicencia,
                v = nombre,
                d = "Certificado subido: " + nombreArchivo,
                u = usuario
            }, null);
        return ruta;
    }
}
