/*
 * Manages quotations stored in SQL Server through Dapper: listing and creating versions,
 * evaluating and recording approval, issuing public hash links, and merging line items from
 * several quotations into one. Each method takes its own connection from the injected context and
 * disposes it before returning. The two multi-step writes, new version and merge, run inside a
 * single transaction that is rolled back and rethrown on any exception. Versions are linked
 * through IdCotizacionPadre. Approval evaluation reuses the active-rule listing, and public links
 * rely on a random token stored once per quotation and later used to read it back.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Cotizaciones;

/// <summary>
/// Versionado, unificación, aprobación y links públicos de cotizaciones.
/// </summary>
public class CotizacionesAvanzadoService : ICotizacionesAvanzadoService
{
    /// <summary>
    /// Source of connections; no connection is kept between calls, so each method opens and
    /// disposes its own.
    /// </summary>
    private readonly ICrmDbContext _db;

    public CotizacionesAvanzadoService(ICrmDbContext db) { _db = db; }

    // ---------- Versionado ----------

    public async Task<IEnumerable<VersionCotizacionDto>> ListarVersionesAsync(int idCotizacion)
    {
        using var c = _db.OpenConnection();
        // Recorre todas las versiones del mismo árbol (raíz + descendientes y ancestros)
        const string Sql = @"
                ;WITH Raiz AS (
                    -- Encontrar la raíz subiendo por IdCotizacionPadre
                    SELECT IdCotizacion, IdCotizacionPadre FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id
                    UNION ALL
                    SELECT c.IdCotizacion, c.IdCotizacionPadre
                    FROM ECRMP_Cotizaciones c
                    INNER JOIN Raiz r ON r.IdCotizacionPadre = c.IdCotizacion
                ),
                Linaje AS (
                    -- Desde la raíz, bajar a todas las versiones hijas
                    SELECT IdCotizacion FROM Raiz WHERE IdCotizacionPadre IS NULL
                    UNION ALL
                    SELECT c.IdCotizacion FROM ECRMP_Cotizaciones c
                    INNER JOIN Linaje l ON c.IdCotizacionPadre = l.IdCotizacion
                )
                SELECT c.IdCotizacion, c.IdCotizacionPadre, ISNULL(c.Version, 1) AS Version,
                       c.FechaCreacion, c.Estatus, c.ImporteTotal, c.CreadoPor,
                       ISNULL(c.RequiereAprobacion, 0) AS RequiereAprobacion, c.AprobadaPor,
                       c.DescuentoPorcentaje
                FROM ECRMP_Cotizaciones c
                INNER JOIN Linaje ON c.IdCotizacion = Linaje.IdCotizacion
                ORDER BY c.Version DESC, c.FechaCreacion DESC
                OPTION (MAXRECURSION 50)";
        // The Raiz step climbs parent links from the given id, and Linaje restarts only from the
        // row whose parent is null, then descends to every child. Example: root 10 with children
        // 11 and 12; asking for 12 climbs to 10 and returns 10, 11 and 12. Chains deeper than 50
        // levels make the query fail because of MAXRECURSION.
        return await c.QueryAsync<VersionCotizacionDto>(Sql, new { id = idCotizacion });
    }

    public async Task<int> CrearNuevaVersionAsync(int idCotizacion, CrearVersionReq req, string usuario)
    {
        using var c = _db.OpenConnection();
        // BeginTransaction needs an open connection, so it is opened explicitly here.
        c.Open();
        using var tx = c.BeginTransaction();
        try
        {
            // Obtener la cotización original
            var orig = await c.QueryFirstOrDefaultAsync(
                "SELECT IdProspecto, ImporteTotal, NotasAdicionales, VigenciaDias, ISNULL(Version,1) AS Version, IdCotizacionPadre FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id",
                new { id = idCotizacion }, tx);
            // Thrown inside the try, so the catch rolls back before the exception reaches the
            // caller.
            if (orig == null) throw new ArgumentException("Cotización no encontrada.");

            // A null stored version counts as 1, so the first copy of an unversioned quotation
            // becomes version 2.
            var versionNueva = (int)orig.Version + 1;
            // The new row takes the source's parent, or the source itself when it has none, so
            // versions created here sit one level below the quotation they started from.
            var padreRaiz = (int?)orig.IdCotizacionPadre ?? idCotizacion;

            // Insert nueva versión — usamos el padre raíz
            // Aplica el descuento si viene en req, si no, ninguno
            decimal descuento = req.NuevoDescuentoPorcentaje ?? 0m;
            // The discount is applied to the source's current total, not to a base price. Example:
            // total 1000 with 15 percent gives 1000 × 0.85 = 850; with no discount the total is
            // copied unchanged, although the stored DescuentoPorcentaje stays null.
            var importeFinal = (decimal)orig.ImporteTotal * (1m - descuento/100m);

            const string InsertSql = @"
                    INSERT INTO ECRMP_Cotizaciones
                        (IdProspecto, FolioWeb, FechaCreacion, ImporteTotal, Estatus, CreadoPor,
                         NotasAdicionales, VigenciaDias, Version, IdCotizacionPadre, DescuentoPorcentaje)
                    OUTPUT INSERTED.IdCotizacion
                    VALUES (@IdProspecto, NULL, GETDATE(), @ImporteTotal, 'VIGENTE', @Usuario,
                            @Notas, @Vigencia, @Version, @Raiz, @Descuento)";
            // OUTPUT INSERTED returns the new id. FolioWeb is inserted as NULL and filled by the
            // next statement because it is built from that id. Example: id 42 and version 3 give
            // COT-00042-V3; RIGHT keeps only the last five digits, so id 123456 yields 23456.
            var idNuevo = await c.ExecuteScalarAsync<int>(InsertSql, new
            {
                IdProspecto = (int)orig.IdProspecto,
                ImporteTotal = importeFinal,
                Usuario = usuario,
                Notas = req.Razon ?? (string)orig.NotasAdicionales,
                Vigencia = (int)orig.VigenciaDias,
                Version = versionNueva,
                Raiz = padreRaiz,
                Descuento = req.NuevoDescuentoPorcentaje
            }, tx);

            // Generar FolioWeb
            await c.ExecuteAsync(
                "UPDATE ECRMP_Cotizaciones SET FolioWeb = 'COT-' + RIGHT('00000' + CAST(@id AS varchar(10)), 5) + '-V' + CAST(@v AS varchar(5)) WHERE IdCotizacion = @id",
                new { id = idNuevo, v = versionNueva }, tx);

            // Copiar partidas
            const string CopySql = @"
                    INSERT INTO ECRMP_Cotizaciones_Partidas
                        (IdCotizacion, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal)
                    SELECT @nuevo, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal
                    FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @origen";
            // Lines are copied with their stored Subtotal, so when a discount was applied the
            // copied subtotals still add up to the pre-discount amount.
            await c.ExecuteAsync(CopySql, new { nuevo = idNuevo, origen = idCotizacion }, tx);

            // Committing only after the header, folio and line copy keeps a version from existing
            // without its lines.
            tx.Commit();
            return idNuevo;
        }
        catch { tx.Rollback(); throw; }
    }

    // ---------- Aprobación ----------

    public async Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync()
    {
        using var c = _db.OpenConnection();
        // Only active rules are returned, ordered by Orden, which sets their priority during
        // evaluation.
        const string Sql = @"
                SELECT IdRegla, Nombre, MontoMin, MontoMax, DescuentoMin, AprobadorUsuario, Activa, Orden
                FROM ECRMP_AprobacionesReglas
                WHERE Activa = 1
                ORDER BY Orden";
        return await c.QueryAsync<AprobacionReglaDto>(Sql);
    }

    public async Task<(bool Requiere, string? Aprobador, string? Regla)> EvaluarAprobacionAsync(int idCotizacion)
    {
        using var c = _db.OpenConnection();
        var cab = await c.QueryFirstOrDefaultAsync(
            "SELECT ImporteTotal, DescuentoPorcentaje FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id",
            new { id = idCotizacion });
        // A missing quotation reports Requiere false and puts the message in the Regla slot, so
        // the bool alone does not tell it apart from "no rule applies".
        if (cab == null) return (false, null, "Cotización no encontrada.");

        decimal monto = (decimal)cab.ImporteTotal;
        decimal? descuento = (decimal?)cab.DescuentoPorcentaje;

        // Rules are sorted again in memory by Orden; the first rule that matches wins.
        var reglas = (await ListarReglasAprobacionAsync()).OrderBy(r => r.Orden);
        foreach (var r in reglas)
        {
            // Diferencia entre el criterio: si solo tiene monto, se evalúa con cualquier descuento
            bool hayMontoCriterio = r.MontoMin != null || r.MontoMax != null;
            // The amount range includes the minimum and excludes the maximum. Example: with
            // MontoMin 10000 and MontoMax 50000, an amount of 50000 does not fit.
            bool okMonto = (r.MontoMin == null || monto >= r.MontoMin.Value) &&
                             (r.MontoMax == null || monto < r.MontoMax.Value);
            bool okDesc = r.DescuentoMin == null || (descuento.HasValue && descuento.Value >= r.DescuentoMin.Value);
            // Amount and discount criteria are joined by OR. A rule with MontoMin 10000 and
            // DescuentoMin 20 still matches a 5000 quotation with a 25 percent discount. A rule
            // with no criteria never matches, and a null discount never meets a discount
            // criterion.
            bool matches = (hayMontoCriterio && okMonto) || (r.DescuentoMin != null && okDesc);
            if (matches)
                return (true, r.AprobadorUsuario, r.Nombre);
        }
        // Reached when the rule list is empty or no rule matched.
        return (false, null, null);
    }

    public async Task AprobarAsync(int idCotizacion, string usuario, string? comentario)
    {
        using var c = _db.OpenConnection();
        // Clears the approval flag and records who approved and when. Status moves to VIGENTE only
        // from PENDIENTE_APROBACION; any other status is kept.
        await c.ExecuteAsync(@"
                UPDATE ECRMP_Cotizaciones SET
                    RequiereAprobacion = 0,
                    AprobadaPor = @Usuario,
                    FechaAprobacion = GETDATE(),
                    Estatus = CASE WHEN Estatus = 'PENDIENTE_APROBACION' THEN 'VIGENTE' ELSE Estatus END
                WHERE IdCotizacion = @id",
            new { id = idCotizacion, Usuario = usuario });
    }

    public async Task RechazarAsync(int idCotizacion, string usuario, string? comentario)
    {
        using var c = _db.OpenConnection();
        // Sets RECHAZADA whatever the prior status, and reuses AprobadaPor and FechaAprobacion to
        // record the rejecter. A CRLF plus a tag is appended to the notes, and a null comment
        // leaves only the tag.
        await c.ExecuteAsync(@"
                UPDATE ECRMP_Cotizaciones SET
                    Estatus = 'RECHAZADA',
                    AprobadaPor = @Usuario,
                    FechaAprobacion = GETDATE(),
                    NotasAdicionales = ISNULL(NotasAdicionales, '') + CHAR(13) + CHAR(10) + '[RECHAZO ' + @Usuario + '] ' + ISNULL(@Comentario, '')
                WHERE IdCotizacion = @id",
            new { id = idCotizacion, Usuario = usuario, Comentario = comentario });
    }

    // ---------- Link público ----------

    public async Task<LinkPublicoCotizacionDto> GenerarLinkPublicoAsync(int idCotizacion)
    {
        using var c = _db.OpenConnection();
        var hash = await c.QueryFirstOrDefaultAsync<string>(
            "SELECT HashUnico FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id",
            new { id = idCotizacion });
        // Reuses an existing hash so repeated calls return the same link; a new token is made only
        // when the stored value is null or empty. For an id that does not exist, the UPDATE
        // affects no row, yet a link is still returned.
        if (string.IsNullOrEmpty(hash))
        {
            // 32 random bytes encode to 44 Base64 characters ending in one '=', which is trimmed,
            // leaving a 43-character token.
            hash = GenerarHashUrlSafe(32);
            await c.ExecuteAsync(
                "UPDATE ECRMP_Cotizaciones SET HashUnico = @h WHERE IdCotizacion = @id",
                new { id = idCotizacion, h = hash });
        }
        // UrlPublica is a relative path; the host is not added here.
        return new LinkPublicoCotizacionDto
        {
            HashUnico = hash,
            UrlPublica = $"/cot/{hash}"
        };
    }

    public async Task<CotizacionDetalle?> ObtenerPorHashAsync(string hash)
    {
        using var c = _db.OpenConnection();
        const string SqlCab = @"
                SELECT c.IdCotizacion, c.IdProspecto, c.FolioWeb, c.FechaCreacion, c.ImporteTotal,
                       c.Estatus, c.CreadoPor, c.NotasAdicionales, c.VigenciaDias,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_Cotizaciones c
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                WHERE c.HashUnico = @h";
        var cab = await c.QueryFirstOrDefaultAsync<Cotizacion>(SqlCab, new { h = hash });
        // No match on HashUnico yields null. The LEFT JOIN keeps a quotation whose prospect is
        // missing, with the prospect fields left null.
        if (cab == null) return null;

        const string SqlPart = @"
                SELECT IdPartida, IdCotizacion, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal
                FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @id ORDER BY IdPartida";
        // Lines are read by the header's id and returned in IdPartida order.
        var partidas = await c.QueryAsync<CotizacionPartida>(SqlPart, new { id = cab.IdCotizacion });
        return new CotizacionDetalle { Cabecera = cab, Partidas = new List<CotizacionPartida>(partidas) };
    }

    // ---------- Unificación ----------

    public async Task<int> UnificarAsync(UnificarCotizacionesReq req, string usuario)
    {
        // Input is checked before any connection is opened, so invalid requests touch no data.
        if (req.IdsOrigen == null || req.IdsOrigen.Count == 0)
            throw new ArgumentException("Debe especificar al menos una cotización origen.");
        // Repeated ids in IdsOrigen are not rejected; a repeated origin copies its lines and
        // writes its log row once per occurrence.
        if (req.IdsOrigen.Contains(req.IdCotizacionDestino))
            throw new ArgumentException("La cotización destino no puede estar en la lista de origen.");

        using var c = _db.OpenConnection();
        c.Open();
        using var tx = c.BeginTransaction();
        try
        {
            // 1. Copiar partidas de cada origen al destino
            foreach (var idOrigen in req.IdsOrigen)
            {
                const string CopySql = @"
                        INSERT INTO ECRMP_Cotizaciones_Partidas
                            (IdCotizacion, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal)
                        SELECT @dest, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal
                        FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @origen";
                // Lines are copied, not moved; the origin keeps its own lines.
                await c.ExecuteAsync(CopySql, new { dest = req.IdCotizacionDestino, origen = idOrigen }, tx);

                const string MarcaSql = @"
                        UPDATE ECRMP_Cotizaciones SET
                            Estatus = 'UNIFICADA',
                            NotasAdicionales = ISNULL(NotasAdicionales, '') + CHAR(13) + CHAR(10) + '⇆ Unificada en cotización #' + CAST(@dest AS NVARCHAR)
                        WHERE IdCotizacion = @origen";
                // The origin is marked UNIFICADA, and a note naming the destination id is appended
                // after a CRLF.
                await c.ExecuteAsync(MarcaSql, new { dest = req.IdCotizacionDestino, origen = idOrigen }, tx);

                const string LogSql = @"
                        INSERT INTO ECRMP_CotizacionesUnificaciones (IdCotizacionDestino, IdCotizacionOrigen, Razon, Usuario)
                        VALUES (@dest, @origen, @razon, @usuario)";
                // One audit row per origin links it to the destination with the reason and the
                // user.
                await c.ExecuteAsync(LogSql,
                    new { dest = req.IdCotizacionDestino, origen = idOrigen, razon = req.Razon, usuario }, tx);
            }

            // 2. Recalcular ImporteTotal del destino
            var totalNuevo = await c.ExecuteScalarAsync<decimal>(
                "SELECT ISNULL(SUM(Subtotal), 0) FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @id",
                new { id = req.IdCotizacionDestino }, tx);

            await c.ExecuteAsync(
                "UPDATE ECRMP_Cotizaciones SET ImporteTotal = @t WHERE IdCotizacion = @id",
                new { id = req.IdCotizacionDestino, t = totalNuevo }, tx);

            // The copies, marks, logs and new total are committed together or, through the catch,
            // not at all.
            tx.Commit();
            return req.IdCotizacionDestino;
        }
        catch { tx.Rollback(); throw; }
    }

    // ---------- Helpers ----------

    private static string GenerarHashUrlSafe(int bytes)
    {
        // A cryptographic random generator makes the token hard to guess, which matters because
        // the hash alone opens the public view.
        using var rng = System.Security.Cryptography.RandomNumberGenerator.Create();
        var b = new byte[bytes];
        rng.GetBytes(b);
        // Dropping '=' and swapping '+' and '/' for '-' and '_' gives Base64url text that fits in
        // a URL path segment without escaping.
        return Convert.ToBase64String(b).TrimEnd('=').Replace('+', '-').Replace('/', '_');
    }
}
