/*
 * Builds and runs SQL through Dapper to list, look up, check for duplicates, save and delete
 * licence rows, using connections from the injected CRM context. The listing assembles its query
 * from shared string fragments: columns, joins, two OUTER APPLY lookups, a per-user visibility
 * predicate and a company-origin filter. If that query raises a SqlException, it retries with a
 * simpler column set. Status values pass through NormalizarEstatus and ResolverEstatusPorFecha
 * before every insert or update. Updates read the previous row, write the new one and append a
 * history event in one transaction, and deletes remove contracts before the licence in another;
 * each method opens and disposes its own connection.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using Licencia = EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia;

public partial class LicenciasRepository : ILicenciasRepository
{
    /// <summary>
    /// Only source of connections; every public method opens its own from it and disposes it with
    /// using, so nothing else is shared between calls.
    /// </summary>
    private readonly ICrmDbContext _db;

    private const string visibilidad = """

        (@soloDe IS NULL
         OR EXISTS (SELECT 1 FROM ECRMP_Empresas e2 WHERE e2.IdEmpresa = l.IdEmpresa
                    AND (e2.AsignadoA = @soloDe
                         OR EXISTS (SELECT 1 FROM ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e2.IdEmpresa AND t.Usuario = @soloDe))))
        """;
    /// <summary>
    /// Columns shared by the listing and the expiring query. Renovaciones, EsMultiempresa and
    /// EsSuscripcion read as 0 when null, and CostoMensual falls back to the catalogue's default
    /// monthly cost when the licence has none. It uses aliases e and cat, so it must be paired with
    /// fromCore.
    /// </summary>
    private const string selCols = """
            SELECT l.IdLicencia, l.IdEmpresa, l.Producto, l.NumeroSerie, l.TipoLicencia,
                   l.Usuarios, l.FechaAdquisicion, l.FechaVencimiento, l.Estatus,
                   l.RutaCertificado, l.Notas, l.CreadoPor, l.FechaCreacion,
                   ISNULL(l.Renovaciones, 0) AS Renovaciones,
                   l.ValorRenovacionEstimado, l.IdProductoCatalogo,
                   l.Version, l.Alias, l.Instalacion, l.AgenteAsignado,
                   l.CicloFacturacion, l.NombrePersonalizado,
                   l.Modalidad, ISNULL(l.EsMultiempresa, 0) AS EsMultiempresa,
                   ISNULL(l.EsSuscripcion, 0) AS EsSuscripcion,
                   ISNULL(l.CostoMensual, cat.CostoMensualDefault) AS CostoMensual,
                   e.RazonSocial AS EmpresaRazon, e.RFC AS EmpresaRfc,
                   cat.Codigo AS ProductoCodigo, cat.Fabricante AS Fabricante,
                   cat.Color AS Color
        """;
    /// <summary>
    /// Starts with a comma so it can follow selCols directly; it reads the cot and cad columns, so
    /// it is only valid together with outerApps.
    /// </summary>
    private const string selCad = """
        ,
                   cot.CotFecha AS CotizacionFecha, cot.CotEstatus AS CotizacionEstatus,
                   cot.CotFolio AS CotizacionFolio, cot.CotId AS CotizacionId,
                   cad.CadInicio AS CadenciaInicio, cad.CadPaso AS CadenciaPaso
        """;
    /// <summary>
    /// Company and catalogue are LEFT JOINs, so a licence without either still appears, with those
    /// columns null.
    /// </summary>
    private const string fromCore = """
            FROM ECRMP_Licencias l
            LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
            LEFT JOIN ECRMP_LicenciasCatalogo cat ON cat.IdProducto = l.IdProductoCatalogo
        """;
    /// <summary>
    /// cot takes the newest quote by creation date that has a line for this licence and is not in
    /// one of the excluded closed statuses. cad takes the most recently started ACTIVA enrolment in
    /// a RENOVACION cadence for any prospect converted into the licence's company. OUTER APPLY
    /// keeps the licence row with null columns when neither exists.
    /// </summary>
    private const string outerApps = """
            OUTER APPLY (
                SELECT TOP 1 c.FechaCreacion AS CotFecha, c.Estatus AS CotEstatus,
                       c.FolioWeb AS CotFolio, c.IdCotizacion AS CotId
                FROM ECRMP_Cotizaciones_Partidas cp
                JOIN ECRMP_Cotizaciones c ON c.IdCotizacion = cp.IdCotizacion
                WHERE cp.IdLicencia = l.IdLicencia
                  AND c.Estatus NOT IN ('RECHAZADA','CANCELADA','VENCIDA','PERDIDA')
                ORDER BY c.FechaCreacion DESC
            ) cot
            OUTER APPLY (
                SELECT TOP 1 i.FechaInicio AS CadInicio, i.UltimoPasoEjecutado AS CadPaso
                FROM ECRMP_CadenciasInscripciones i
                JOIN ECRMP_Cadencias cd ON cd.IdCadencia = i.IdCadencia AND cd.Tipo = 'RENOVACION'
                JOIN ECRMP_Prospectos p ON p.IdProspecto = i.IdProspecto
                WHERE p.IdEmpresaConvertida = l.IdEmpresa AND i.Estado = 'ACTIVA'
                ORDER BY i.FechaInicio DESC
            ) cad
        """;

    // Cola común del listado: filtro por origen de la empresa y orden.
    private static readonly string _colaListado =
        "\n  AND " + FiltroEmpOrigen("l.IdEmpresa") + "\nORDER BY e.RazonSocial, l.FechaVencimiento";

    public LicenciasRepository(ICrmDbContext db) => _db = db;

    private static string FiltroEmpOrigen(string columnaEmpresa) =>
        "(@empOrigen IS NULL OR EXISTS (SELECT 1 FROM ECRMP_Prospectos empo\n" +
        $"        WHERE empo.IdEmpresaConvertida = {columnaEmpresa} AND empo.Origen = @empOrigen))";

    /// <summary>
    /// Filters by optional status, company and free text, restricts rows to what soloDe may see and
    /// to companies of origin empOrigen, and orders by company name, then expiry date.
    /// </summary>
    public async Task<IEnumerable<Licencia>> ListarAsync(string? estatus, int? idEmpresa, string? texto,
                                                         string? soloDe = null, string? empOrigen = null)
    {
        using var cn = _db.OpenConnection();
        // Variante sin HastaFechaRenovacion/OrigenNombre calculados (0/NULL).
        const string selRenovExtra = """
            ,
                       0 AS HastaFechaRenovacion, NULL AS OrigenNombre
            """;
        // Sets HastaFechaRenovacion to 1 when any RENOVACION enrolment of a prospect converted
        // into the company has HastaFechaRenovacion = 1, and takes OrigenNombre from the licence's
        // OrigenDescubrimiento column.
        const string selRenovExtraDescub = """
            ,
                       CONVERT(bit, CASE WHEN EXISTS (
                           SELECT 1 FROM ECRMP_CadenciasInscripciones ci
                           JOIN ECRMP_Cadencias cad ON cad.IdCadencia = ci.IdCadencia
                           JOIN ECRMP_Prospectos p ON p.IdProspecto = ci.IdProspecto
                           WHERE cad.Tipo = 'RENOVACION' AND p.IdEmpresaConvertida = l.IdEmpresa
                                 AND ci.HastaFechaRenovacion = 1) THEN 1 ELSE 0 END) AS HastaFechaRenovacion,
                       CONVERT(NVARCHAR(100), l.OrigenDescubrimiento) AS OrigenNombre
            """;

        // Origen de empresa: derivado por subquery escalar correlacionada.
        const string selOrigen = """
            ,
                       (SELECT TOP 1 p3.Origen FROM ECRMP_Prospectos p3
                         WHERE p3.IdEmpresaConvertida = l.IdEmpresa
                         ORDER BY p3.FechaCreacion DESC) AS OrigenNombre
            """;
        // Fragments are joined in a fixed order: shared columns, quote and cadence columns, the
        // chosen renewal variant, origin, FROM, the OUTER APPLYs and the WHERE filters. The text
        // ends with "AND" plus the visibility predicate, and the caller then appends _colaListado
        // for the origin filter and ORDER BY. Text search matches product, serial, company name or
        // alias.
        string BuildSql(string renov) =>
            selCols + selCad + renov + selOrigen + "\n" + fromCore + "\n" + outerApps + "\n" +
            "WHERE (@estatus IS NULL OR l.Estatus = @estatus)\n" +
            "  AND (@idEmpresa IS NULL OR l.IdEmpresa = @idEmpresa)\n" +
            "  AND (@texto IS NULL OR l.Producto LIKE @likeTexto OR l.NumeroSerie LIKE @likeTexto OR e.RazonSocial LIKE @likeTexto OR l.Alias LIKE @likeTexto)\n" +
            "  AND" + visibilidad;
        // Blank status or text become null so their filter is skipped. likeTexto wraps the raw
        // text, so "ofi" becomes "%ofi%". When texto is blank, @texto is null and that filter
        // passes whatever likeTexto holds.
        var parametros = new
        {
            estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
            idEmpresa,
            texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
            likeTexto = $"%{texto}%",
            soloDe,
            empOrigen,
        };
        // Any SqlException from the full query triggers the retry, not only a missing column. The
        // retry reuses the same open connection and parameters, puts 0 and NULL in place of the
        // computed columns, and lets a second failure propagate.
        try
        {
            return await cn.QueryAsync<Licencia>($"{BuildSql(selRenovExtraDescub)}{_colaListado}", parametros);
        }
        catch (Microsoft.Data.SqlClient.SqlException)
        {
            // Fail-soft: columna HastaFechaRenovacion aún no disponible en algún ambiente → grid sin flags.
            return await cn.QueryAsync<Licencia>($"{BuildSql(selRenovExtra)}{_colaListado}", parametros);
        }
    }

    /// <summary>
    /// Returns null both when no licence has this id and when its IdEmpresa is null.
    /// </summary>
    public async Task<int?> EmpresaDeAsync(int id)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryFirstOrDefaultAsync<int?>(
            "SELECT IdEmpresa FROM ECRMP_Licencias WHERE IdLicencia = @id", new { id });
    }

    /// <summary>
    /// Antiduplicado. Señal primaria global: mismo número de serie (sin '-' ni
    /// espacios, en mayúsculas) ya registrado en cualquier empresa. Sin serie:
    /// mismo producto (IdProductoCatalogo, o texto normalizado contra
    /// NombrePersonalizado/Producto), misma empresa y Estatus='VIGENTE'.
    /// </summary>
    public async Task<bool> ExisteDuplicadoAsync(int idEmpresa, int? idProductoCatalogo, string? producto, string? numeroSerie, int? excludeId)
    {
        using var cn = _db.OpenConnection();

        // The serial branch applies when the serial, stripped of hyphens and spaces, is non-empty,
        // and it searches every company regardless of status; "ab-12 3" matches a stored "AB123".
        // Without a serial, the product branch looks only at VIGENTE rows of the same company. It
        // matches by catalogue id when one is given, or by NombrePersonalizado (falling back to
        // Producto) normalised the same way. excludeId keeps the row being edited out of the
        // check.
        var idDup = await cn.ExecuteScalarAsync<int?>(
            @"SELECT TOP 1 IdLicencia FROM ECRMP_Licencias
               WHERE (@excludeId IS NULL OR IdLicencia <> @excludeId)
                 AND ( (REPLACE(REPLACE(ISNULL(@numeroSerie,''),'-',''),' ','') <> ''
                        AND UPPER(REPLACE(REPLACE(NumeroSerie,'-',''),' ',''))
                            = UPPER(REPLACE(REPLACE(@numeroSerie,'-',''),' ','')))
                    OR (REPLACE(REPLACE(ISNULL(@numeroSerie,''),'-',''),' ','') = ''
                        AND IdEmpresa = @idEmpresa AND Estatus = 'VIGENTE'
                        AND ( (@idProductoCatalogo IS NOT NULL AND IdProductoCatalogo = @idProductoCatalogo)
                           OR (UPPER(REPLACE(REPLACE(ISNULL(NombrePersonalizado, Producto),'-',''),' ',''))
                               = UPPER(REPLACE(REPLACE(@producto,'-',''),' ',''))) )) )",
            new { idEmpresa, idProductoCatalogo, producto, numeroSerie, excludeId });
        // Only whether a row matched matters; the found id is discarded.
        return idDup.HasValue;
    }

    /// <summary>
    /// Normalización de la serie para el antiduplicado global: mayúsculas, sin
    /// '-' y sin espacios. Serie vacía no bloquea (no es duplicado de nada).
    /// </summary>
    internal static string SerieNormalizadaGlobal(string? serie) =>
        (serie ?? "").Replace("-", "").Replace(" ", "").Trim().ToUpperInvariant();

    /// <summary>
    /// Uses the same serial rule as ExisteDuplicadoAsync, but normalised in C# first, so SQL
    /// compares the stripped, uppercased column with a ready value; " xy-9 9 " becomes "XY99". Trim
    /// runs after spaces are removed, so it only strips other whitespace such as tabs.
    /// </summary>
    public async Task<bool> ExisteSerieGlobalAsync(string? numeroSerie, int? excludeId)
    {
        var norm = SerieNormalizadaGlobal(numeroSerie);
        // Returning here means blank or hyphen-only serials never reach the database.
        if (norm.Length == 0) return false;  // serie vacía nunca es duplicado

        using var cn = _db.OpenConnection();
        var idDup = await cn.ExecuteScalarAsync<int?>(
            @"SELECT TOP 1 IdLicencia FROM ECRMP_Licencias
               WHERE UPPER(REPLACE(REPLACE(NumeroSerie,'-',''),' ','')) = @norm
                 AND (@excludeId IS NULL OR IdLicencia <> @excludeId)",
            new { norm, excludeId });
        return idDup.HasValue;
    }

    // ===== Estatus aprobados =====

    internal static readonly string[] EstatusAprobados = ["VIGENTE", "PROXIMO_VENCER", "VENCIDO", "SIN_PEDIDO"];

    /// <summary>
    /// Trims and uppercases, maps ACTIVA and ACTIVO to VIGENTE and CANCELADA to VENCIDO, and
    /// returns null for anything outside EstatusAprobados, including null or empty input. For
    /// example, " activo " gives "VIGENTE" and "pendiente" gives null.
    /// </summary>
    internal static string? NormalizarEstatus(string? estatus)
    {
        var v = (estatus ?? "").Trim().ToUpperInvariant();
        if (v is "ACTIVA" or "ACTIVO") return "VIGENTE";  // alias tolerado
        if (v is "CANCELADA") return "VENCIDO";  // alias tolerado
        return EstatusAprobados.Contains(v) ? v : null;
    }

    /// <summary>Estatus a guardar: el solicitado si es válido; si no, el actual
    /// si es válido; si tampoco, el actual tal cual o VIGENTE si viene vacío.</summary>
    internal static string? ResolverEstatusPorFecha(string? solicitado, string? actual)
    {
        // No date is read; the result depends only on the two strings. ("vencido", "VIGENTE")
        // gives "VENCIDO", (null, "activa") gives "VIGENTE", ("x", "OTRO ") gives "OTRO", and
        // (null, null) gives "VIGENTE".
        var s = NormalizarEstatus(solicitado); if (s is not null) return s;
        var a = NormalizarEstatus(actual); if (a is not null) return a;
        return string.IsNullOrWhiteSpace(actual) ? "VIGENTE" : actual.Trim(); // inválido previo: se preserva intacto
    }

    /// <summary>
    /// Reads the bare row without the company, catalogue, quote or cadence fields the listing adds;
    /// returns null when the id is absent.
    /// </summary>
    public async Task<Licencia?> GetAsync(int id)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryFirstOrDefaultAsync<Licencia>(
            "SELECT * FROM ECRMP_Licencias WHERE IdLicencia = @id", new { id });
    }

    /// <summary>
    /// Returns the licence id in both paths. The date check compares calendar dates only, so
    /// same-day values with different times pass, and it throws before any connection is opened.
    /// </summary>
    public async Task<int> GuardarAsync(LicenciaReq req, string usuario)
    {
        // Validación backend: vencimiento no anterior a adquisición.
        if (req.FechaAdquisicion.HasValue && req.FechaVencimiento.HasValue &&
            req.FechaVencimiento.Value.Date < req.FechaAdquisicion.Value.Date)
            throw new ArgumentException("La fecha de vencimiento no puede ser anterior a la fecha de adquisición.");

        using var cn = _db.OpenConnection();
        // A null, zero or negative id takes the insert path below.
        if (req.IdLicencia is > 0)
        {
            // Los cambios relevantes se registran en Historial_Eventos dentro de la
            // misma transacción del UPDATE.
            using var tx = cn.BeginTransaction();
            try
            {
                // Previous values are read inside the transaction and before the UPDATE, because
                // the history entry compares them with the request; read afterwards they would
                // already hold the new values.
                var actual = await cn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT IdEmpresa, Estatus, NumeroSerie, FechaVencimiento FROM ECRMP_Licencias WHERE IdLicencia=@id",
                    new { id = req.IdLicencia.Value }, tx);
                // Thrown inside the try, so the transaction is rolled back and the exception
                // rethrown.
                if (actual == null)
                    throw new ArgumentException("La licencia no existe.");

                // `actual` es dynamic (Dapper): .FechaVencimiento/.IdEmpresa/.Estatus/.NumeroSerie vienen de la entidad.
                var vencAnt = (DateTime?)actual.FechaVencimiento;
                var empresaAnt = (int?)actual.IdEmpresa;
                var estatusAnt = (string?)actual.Estatus;
                var serieAnt = (string?)actual.NumeroSerie;

                // ===== Estatus: el solicitado si es válido; si no, el actual =====
                req.Estatus = ResolverEstatusPorFecha(req.Estatus, estatusAnt);
                // req.Estatus was rewritten just above, which changes the caller's object, and an
                // invalid requested status falls back to the stored one. Binding the request
                // itself overwrites every listed column, nulls included; CreadoPor,
                // RutaCertificado and the other unlisted columns are left as stored.
                await cn.ExecuteAsync(
                    "UPDATE ECRMP_Licencias SET IdEmpresa=@IdEmpresa, IdProductoCatalogo=@IdProductoCatalogo, Producto=@Producto, NumeroSerie=@NumeroSerie, Version=@Version, Alias=@Alias, TipoLicencia=@TipoLicencia, Instalacion=@Instalacion, Usuarios=@Usuarios, AgenteAsignado=@AgenteAsignado, FechaAdquisicion=@FechaAdquisicion, FechaVencimiento=@FechaVencimiento, CostoMensual=@CostoMensual, CicloFacturacion=@CicloFacturacion, ValorRenovacionEstimado=@ValorRenovacionEstimado, EsSuscripcion=@EsSuscripcion, Modalidad=@Modalidad, EsMultiempresa=@EsMultiempresa, Estatus=@Estatus, Notas=@Notas WHERE IdLicencia=@IdLicencia",
                    req, tx);

                // Parallel lists: impactos holds "Field: old" and impactosValorNuevo holds "Field:
                // new" in the same order, so the joined strings line up field by field.
                var impactos = new List<string>();
                var impactosValorNuevo = new List<string>();
                // Expiry is compared by date only, so a time change within the same day is not
                // logged, while going from null to a date is.
                var vaAnt = vencAnt?.Date;
                var vaNv = req.FechaVencimiento?.Date;
                if (vaAnt != vaNv)
                {
                    impactos.Add($"FechaVencimiento: {vencAnt?.ToString("yyyy-MM-dd") ?? ""}");
                    impactosValorNuevo.Add($"FechaVencimiento: {req.FechaVencimiento?.ToString("yyyy-MM-dd") ?? ""}");
                }
                // This flag also decides which company id the history row is filed under.
                var cambioEmpresa = empresaAnt != req.IdEmpresa;
                if (cambioEmpresa)
                {
                    impactos.Add($"IdEmpresa: {empresaAnt?.ToString() ?? ""}");
                    impactosValorNuevo.Add($"IdEmpresa: {req.IdEmpresa?.ToString() ?? ""}");
                }
                // req.Estatus is already normalised, so an old "vigente " against "VIGENTE" logs
                // nothing.
                if (!string.Equals((estatusAnt ?? "").Trim(), req.Estatus, StringComparison.OrdinalIgnoreCase))
                {
                    impactos.Add($"Estatus: {(string.IsNullOrWhiteSpace(estatusAnt) ? "" : estatusAnt.Trim())}");
                    impactosValorNuevo.Add($"Estatus: {req.Estatus ?? ""}");
                }
                // Comparison is trimmed and case-insensitive, but inner hyphens and spaces count,
                // unlike the duplicate check, so "AB-1" to "AB1" is logged.
                if (!string.Equals((serieAnt ?? "").Trim(), (req.NumeroSerie ?? "").Trim(), StringComparison.OrdinalIgnoreCase))
                {
                    impactos.Add($"NumeroSerie: {(string.IsNullOrWhiteSpace(serieAnt) ? "" : serieAnt.Trim())}");
                    impactosValorNuevo.Add($"NumeroSerie: {(string.IsNullOrWhiteSpace(req.NumeroSerie) ? "" : req.NumeroSerie.Trim())}");
                }
                // A history row is written only when at least one of these four fields changed;
                // edits to other columns leave no entry.
                if (impactos.Count > 0)
                {
                    var campo = string.Join("; ", impactos);
                    var valorNuevoSnap = string.Join("; ", impactosValorNuevo);
                    // EmpresaId gets the new company when it changed, else 0 through ISNULL, and
                    // EmpresaTipo is the fixed code 'C'. ValorAnterior and ValorNuevo hold the
                    // joined lists, and CampoModificado holds "Licencia modificada: old → new". A
                    // status change from VIGENTE to VENCIDO gives va "Estatus: VIGENTE" and vn
                    // "Estatus: VENCIDO".
                    await cn.ExecuteAsync(@"
                        INSERT INTO dbo.EnlaceCRM_Historial_Eventos
                          (EmpresaTipo, EmpresaId, CampoModificado,
                           ValorAnterior, ValorNuevo, UsuarioModifico,
                           IdLicenciaEnlace)
                        VALUES
                          ('C', ISNULL(@ed, 0), @d,
                           @va, @vn, @u,
                           @id);",
                        new
                        {
                            id = req.IdLicencia.Value,
                            eo = cambioEmpresa ? empresaAnt : null,
                            ed = cambioEmpresa ? req.IdEmpresa : null,
                            va = campo,
                            vn = valorNuevoSnap,
                            d = $"Licencia modificada: {campo} → {valorNuevoSnap}",
                            u = usuario,
                        }, tx);
                }

                // Commit happens only after both the UPDATE and the history insert succeed; an
                // exception between them rolls both back.
                tx.Commit();
                return req.IdLicencia.Value;
            }
            catch { tx.Rollback(); throw; }
        }
        // En el alta se registra como CreadoPor el usuario autenticado.
        req.Estatus = ResolverEstatusPorFecha(req.Estatus, null);
        // With no current value, a missing or invalid requested status becomes VIGENTE. OUTPUT
        // INSERTED.IdLicencia makes the new identity the scalar result. CreadoPor is taken from
        // usuario, not from the request, and no history event is written for inserts.
        return await cn.ExecuteScalarAsync<int>(@"INSERT INTO ECRMP_Licencias (IdEmpresa, IdProductoCatalogo, Producto, NumeroSerie, Version, Alias, TipoLicencia, Instalacion, Usuarios, AgenteAsignado, FechaAdquisicion, FechaVencimiento, CostoMensual, CicloFacturacion, ValorRenovacionEstimado, EsSuscripcion, Modalidad, EsMultiempresa, Estatus, Notas, CreadoPor)
            OUTPUT INSERTED.IdLicencia
            VALUES (@IdEmpresa, @IdProductoCatalogo, @Producto, @NumeroSerie, @Version, @Alias, @TipoLicencia, @Instalacion, @Usuarios, @AgenteAsignado, @FechaAdquisicion, @FechaVencimiento, @CostoMensual, @CicloFacturacion, @ValorRenovacionEstimado, @EsSuscripcion, @Modalidad, @EsMultiempresa, @Estatus, @Notas, @CreadoPor)",
            new
            {
                req.IdEmpresa, req.IdProductoCatalogo, req.Producto, req.NumeroSerie, req.Version, req.Alias,
                req.TipoLicencia, req.Instalacion, req.Usuarios, req.AgenteAsignado, req.FechaAdquisicion,
                req.FechaVencimiento, req.CostoMensual, req.CicloFacturacion, req.ValorRenovacionEstimado,
                req.EsSuscripcion, req.Modalidad, req.EsMultiempresa, req.Estatus, req.Notas,
                CreadoPor = usuario,
            });
    }

    /// <summary>
    /// Contracts are deleted before the licence, inside one transaction, so contract rows pointing
    /// at it are gone first and a failure in either step restores both. An unknown id deletes
    /// nothing and does not throw.
    /// </summary>
    public async Task EliminarAsync(int id)
    {
        using var cn = _db.OpenConnection();
        using var tx = cn.BeginTransaction();
        try
        {
            await cn.ExecuteAsync("DELETE FROM ECRMP_LicenciasContratos WHERE IdLicencia=@id", new { id }, tx);
            await cn.ExecuteAsync("DELETE FROM ECRMP_Licencias WHERE IdLicencia=@id", new { id }, tx);
            tx.Commit();
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// Both conditions must hold: the stored status must already be PROXIMO_VENCER, and the expiry
    /// must fall between now and diasUmbral days ahead on server time. With diasUmbral 30, expiries
    /// within the next 30 days are kept, but a licence expiring soon that is still VIGENTE is
    /// excluded. No per-user visibility filter applies, and the soonest expiry comes first.
    /// </summary>
    public async Task<IEnumerable<Licencia>> ProximasAVencerAsync(int diasUmbral, string? empOrigen = null)
    {
        using var cn = _db.OpenConnection();
        // RENOVACION: fecha de último avance de la cadencia activa de la empresa
        // (subquery escalar correlacionada).
        const string selRenovCadFecha = """
            (SELECT TOP 1 ci.FechaUltimoAvance
               FROM ECRMP_CadenciasInscripciones ci
               JOIN ECRMP_Cadencias cad ON cad.IdCadencia = ci.IdCadencia
              WHERE cad.Tipo = 'RENOVACION' AND ci.Estado = 'ACTIVA'
                AND ci.IdProspecto IN (SELECT p2.IdProspecto FROM ECRMP_Prospectos p2
                                        WHERE p2.IdEmpresaConvertida = l.IdEmpresa)
              ORDER BY ISNULL(ci.FechaInicio, GETDATE()) DESC)
            """;
        // RenovCadenciaFecha is the last-advance date of an ACTIVA RENOVACION enrolment of any
        // prospect converted into the company, newest start first. Null start dates sort as if
        // they started now.
        return await cn.QueryAsync<Licencia>(
            $"""
            {selCols}, {selRenovCadFecha} AS RenovCadenciaFecha
            {fromCore}
            WHERE l.Estatus = 'PROXIMO_VENCER' AND l.FechaVencimiento BETWEEN GETDATE() AND DATEADD(day, @diasUmbral, GETDATE())
              AND {FiltroEmpOrigen("l.IdEmpresa")}
            ORDER BY l.FechaVencimiento
            """, new { diasUmbral, empOrigen });
    }

    /// <summary>
    /// Invoices linked to the licence, newest issue date first. Any exception yields an empty list
    /// instead of an error, so callers see the same result as for a licence with no invoices.
    /// </summary>
    public async Task<IEnumerable<LicenciaFacturaDto>> FacturasDeAsync(int idLicencia)
    {
        using var cn = _db.OpenConnection();
        try
        {
            return await cn.QueryAsync<LicenciaFacturaDto>(@"
                SELECT
                    f.IdFactura,
                    f.Folio,
                    f.FechaEmision,
                    f.MontoCOP,
                    f.Estatus,
                    f.RutaPDF
                FROM ECRMP_Facturas f
                WHERE f.IdLicencia = @id
                ORDER BY f.FechaEmision DESC;",
                new { id = idLicencia });
        }
        catch { return Array.Empty<LicenciaFacturaDto>(); }
    }
}
