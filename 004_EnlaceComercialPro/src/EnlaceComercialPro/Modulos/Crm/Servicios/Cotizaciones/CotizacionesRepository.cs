/*
 * Reads and writes quotes and their line items in SQL Server through Dapper, opening a new
 * connection from the injected context in each method. Saving prices each line with
 * CalcularPartida, sums the results, then inserts or updates the header and rewrites every line
 * inside one transaction, keeping only license ids that the support service confirms for the
 * prospect's company. Many reads, updates and deletes take an optional owner id, soloDe: null
 * applies no filter, otherwise rows are limited to prospects created by that user. Saving and
 * status changes may also run the crmp_programar_llamada procedure for the prospect.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public class CotizacionesRepository : ICotizacionesRepository
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Can be null because the constructor defaults it; GuardarAsync checks it before logging.
    /// </summary>
    private readonly ILogger<CotizacionesRepository> _log;
    /// <summary>
    /// Used only by GuardarAsync, before the transaction opens, to confirm which license ids belong
    /// to the prospect's company.
    /// </summary>
    private readonly ISoporteConsultasService _soporte;
    public CotizacionesRepository(ICrmDbContext db,
        ISoporteConsultasService soporte,
        ILogger<CotizacionesRepository> log = null)
    { _db = db; _soporte = soporte; _log = log; }

    /// <summary>
    /// Sets EnGate without checking rows affected, so an unknown id changes nothing and raises no
    /// error.
    /// </summary>
    public async Task MarcarGatePendienteAsync(int id)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(
            "UPDATE ECRMP_Cotizaciones SET EnGate = 1 WHERE IdCotizacion = @id",
            new { id });
    }

    /// <summary>
    /// Like MarcarGatePendienteAsync, an unknown id silently updates nothing.
    /// </summary>
    public async Task MarcarPendienteAprobacionAsync(int id)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(
            "UPDATE ECRMP_Cotizaciones SET PendienteAprobacion = 1 WHERE IdCotizacion = @id",
            new { id });
    }

    // ¿La cotización está pendiente de aprobación?
    public async Task<bool> AprobacionPendienteAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // With no matching row ExecuteScalarAsync<int> yields 0, and ISNULL turns a NULL flag into
        // 0, so both cases read as not pending.
        var v = await conn.ExecuteScalarAsync<int>(
            "SELECT ISNULL(PendienteAprobacion,0) FROM ECRMP_Cotizaciones WHERE IdCotizacion=@id",
            new { id });
        return v > 0;
    }

    /// <summary>
    /// Prices one line in cents with AwayFromZero rounding at each step. Example: quantity 3, price
    /// 10.005 rounds to 10.01, and the gross total is 30.03. A 10 discount becomes 0.10, so the
    /// discount is 3.00 and the base is 27.03. A 16 VAT becomes 0.16, and 27.03 × 0.16 = 4.3248
    /// rounds to 4.32. The returned subtotal is the discounted base, not the gross quantity ×
    /// price.
    /// </summary>
    internal static (decimal precioUnitario,
                     decimal descuentoPorcentaje,
                     decimal descuentoMonto,
                     decimal subtotal,
                     decimal ivaPorcentaje,
                     decimal ivaMonto)
    CalcularPartida(decimal cantidad,
        decimal precioUnitario,
        decimal descuentoPorcentaje,
        decimal ivaPorcentaje)
    {
        decimal puRedondeado = decimal.Round(precioUnitario, 2, MidpointRounding.AwayFromZero);

        decimal subtotal = decimal.Round(cantidad * puRedondeado, 2, MidpointRounding.AwayFromZero);

        // Values above 1 are read as whole percentages and values up to 1 as fractions, so 10 and
        // 0.10 both mean ten percent, and an input of exactly 1 means one hundred percent.
        decimal porcentajeDesc = descuentoPorcentaje > 1
            ? descuentoPorcentaje / 100m
            : descuentoPorcentaje;

        // Clamps the fraction to the 0–1 range, so negative discounts count as none and the
        // discount can never exceed the subtotal.
        if (porcentajeDesc < 0)
            porcentajeDesc = 0;
        if (porcentajeDesc > 1)
            porcentajeDesc = 1;

        decimal montoDesc = decimal.Round(subtotal * porcentajeDesc, 2, MidpointRounding.AwayFromZero);
        // Because the discount is capped at the subtotal, this base is never negative. It is the
        // amount VAT is charged on.
        decimal baseIva = decimal.Round(subtotal - montoDesc, 2, MidpointRounding.AwayFromZero);

        // VAT uses the same percent-or-fraction reading and the same 0–1 clamp as the discount.
        decimal porcentajeIva = ivaPorcentaje > 1
            ? ivaPorcentaje / 100m
            : ivaPorcentaje;

        if (porcentajeIva < 0)
            porcentajeIva = 0;
        if (porcentajeIva > 1)
            porcentajeIva = 1;

        decimal montoIva = decimal.Round(baseIva * porcentajeIva, 2, MidpointRounding.AwayFromZero);

        return (puRedondeado, porcentajeDesc, montoDesc, baseIva, porcentajeIva, montoIva);
    }

    /// <summary>
    /// SQL predicate that holds when any active rule matches the quote aliased cz. A rule can match
    /// by amount range, with the minimum inclusive, the maximum exclusive and a null bound left
    /// open. It can also match by a discount threshold that the quote's DescuentoPorcentaje meets
    /// or exceeds.
    /// </summary>
    private const string ReglaAprobacionSql =
        "EXISTS (SELECT 1 FROM ECRMP_AprobacionesReglas ar WHERE ar.Activa = 1 AND (\n" +
        "                       ((ar.MontoMin IS NOT NULL OR ar.MontoMax IS NOT NULL)\n" +
        "                         AND (ar.MontoMin IS NULL OR cz.ImporteTotal >= ar.MontoMin)\n" +
        "                         AND (ar.MontoMax IS NULL OR cz.ImporteTotal < ar.MontoMax))\n" +
        "                    OR (ar.DescuentoMin IS NOT NULL AND cz.DescuentoPorcentaje IS NOT NULL AND cz.DescuentoPorcentaje >= ar.DescuentoMin)))";

    /// <summary>
    /// Flag expression embedded in the list and detail queries. It is true when the stored
    /// RequiereAprobacion is 1, or when AprobadaPor is still null and an active rule matches.
    /// Example: with a rule whose MontoMin is 50000 and MontoMax is null, an unapproved quote of
    /// 60000 needs approval. Once AprobadaPor is filled in, only the stored flag counts.
    /// </summary>
    private const string RequiereAprobacionSql =
        "(ISNULL(cz.RequiereAprobacion, 0) = 1 OR (cz.AprobadaPor IS NULL AND EXISTS (SELECT 1 FROM ECRMP_AprobacionesReglas ar WHERE ar.Activa = 1 AND (\n" +
        "                       ((ar.MontoMin IS NOT NULL OR ar.MontoMax IS NOT NULL)\n" +
        "                         AND (ar.MontoMin IS NULL OR cz.ImporteTotal >= ar.MontoMin)\n" +
        "                         AND (ar.MontoMax IS NULL OR cz.ImporteTotal < ar.MontoMax))\n" +
        "                    OR (ar.DescuentoMin IS NOT NULL AND cz.DescuentoPorcentaje IS NOT NULL AND cz.DescuentoPorcentaje >= ar.DescuentoMin)))))";

    /// <summary>
    /// Blank estatus or texto become null so their filters drop out. Text matches part of the
    /// prospect name or the exact quote id as text. Because ownership is checked on the left-joined
    /// prospect, quotes with no prospect row are excluded whenever soloDe is given. Results are
    /// newest first, with the id breaking ties.
    /// </summary>
    public async Task<IEnumerable<Cotizacion>> ListarAsync(string estatus, string texto, string soloDe = null)
    {
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync<Cotizacion>(
            $@"SELECT p.NombreRazon AS EmpresaProspecto,
                       cz.*, {RequiereAprobacionSql} AS RequiereAprobacionCalc, u.Nombre AS UsuarioCreador, p.Latitud AS ProspectoLatitud, p.Longitud AS ProspectoLongitud
                FROM ECRMP_Cotizaciones cz
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = cz.IdProspecto
                LEFT JOIN ECRMP_Usuarios   u ON u.IdUsuario   = cz.CreadoPorIdUsuario
                WHERE (@estatus IS NULL OR cz.Estatus = @estatus)
                  AND (@texto  IS NULL OR p.NombreRazon LIKE @likeTexto OR CAST(cz.IdCotizacion AS varchar) = @texto)
                  AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)
                ORDER BY cz.FechaCreacion DESC, cz.IdCotizacion DESC",
            new
            {
                estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = "%" + texto + "%",
                soloDe
            });
    }

    // "DD/MM/YYYY|N" de lo visible: fecha de la más reciente y total.
    public async Task<string> LatidoAsync(string estatus, string soloDe = null)
    {
        using var conn = _db.OpenConnection();
        // Style 103 formats the date as dd/mm/yyyy. With no matching rows MAX is NULL, so under
        // SQL Server's default null concatenation the whole string is NULL and the fallback "0|0"
        // is returned.
        return await conn.ExecuteScalarAsync<string>(
                   @"SELECT CONVERT(varchar(10), MAX(cz.FechaCreacion), 103) + '|' + CAST(COUNT(*) AS varchar(12))
                     FROM ECRMP_Cotizaciones cz
                     LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = cz.IdProspecto
                     WHERE (@estatus IS NULL OR cz.Estatus = @estatus)
                       AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)",
                   new
                   {
                       estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                       soloDe
                   })
               ?? "0|0";
    }

    /// <summary>
    /// Returns null when the quote does not exist or fails the owner filter, and line items are
    /// loaded only after the header passes. The line query has no ORDER BY.
    /// </summary>
    public async Task<CotizacionDetalle> GetDetalleAsync(int id, string soloDe = null)
    {
        using var conn = _db.OpenConnection();
        var cabecera = await conn.QueryFirstOrDefaultAsync<Cotizacion>(
            $@"SELECT p.NombreRazon AS EmpresaProspecto,
                       cz.*, {RequiereAprobacionSql} AS RequiereAprobacionCalc, u.Nombre AS UsuarioCreador, p.Latitud AS ProspectoLatitud, p.Longitud AS ProspectoLongitud
                FROM ECRMP_Cotizaciones cz
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = cz.IdProspecto
                LEFT JOIN ECRMP_Usuarios  u ON u.IdUsuario = cz.CreadoPorIdUsuario
                WHERE cz.IdCotizacion = @id
                  AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)",
            new { id, soloDe });

        if (cabecera == null) return null;

        var partidas = await conn.QueryAsync<CotizacionPartida>(
            "SELECT * FROM ECRMP_CotizacionesPartidas WHERE IdCotizacion = @id",
            new { id });

        return new CotizacionDetalle
        {
            Cabecera = cabecera,
            Partidas = new List<CotizacionPartida>(partidas)
        };
    }

    /// <summary>
    /// A null idPlantilla clears the template. A quote that is missing or belongs to another owner
    /// is left unchanged without error.
    /// </summary>
    public async Task SetPlantillaAsync(int id, int? idPlantilla, string soloDe = null)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync(
            @"UPDATE c SET c.IdPlantillaPdf = @idPlantilla
              FROM ECRMP_Cotizaciones c
              LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
              WHERE c.IdCotizacion = @id
                AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)",
            new { id, idPlantilla, soloDe });
    }

    /// <summary>
    /// Returns the quote id, whether new or existing. A positive IdCotizacion updates that quote
    /// and replaces all its lines; anything else creates a new quote in Borrador status.
    /// </summary>
    public async Task<int> GuardarAsync(CotizacionReq req, string usuario)
    {
        // Re-validar licencia contra la empresa del prospecto (anti-manipulación de IdLicencia).
        var idsLicencia = (req.Partidas ?? new List<CotizacionPartidaReq>())
            .Where(x => x.IdLicencia != null && x.IdLicencia > 0)
            .Select(x => x.IdLicencia.Value)
            .Distinct()
            .ToArray();

        // When no line carries a license, the service call is skipped and the valid set stays
        // empty.
        var licValidas = idsLicencia.Length == 0
            ? new HashSet<int>()
            : new HashSet<int>(await _soporte.LicenciasDeLaEmpresaDelProspectoAsync(req.IdProspecto, idsLicencia));

        using var conn = _db.OpenConnection();

        // Every write below uses this transaction, so a failed line insert or procedure call also
        // undoes the header change.
        using var tx = conn.BeginTransaction();

        try
        {
            decimal subtotalTotal = 0;
            decimal descuentoTotal = 0;
            decimal ivaTotal = 0;

            // Checked before any write, so invalid quantities or prices leave the database
            // untouched.
            if (req.Partidas.Any(p => p.Cantidad <= 0 || p.PrecioUnitario < 0))
            {
                throw new InvalidOperationException("Cada partida debe tener cantidad mayor a cero y precio no negativo.");
            }

            foreach (var partida in req.Partidas)
            {
                // Overwrites the request's price with its rounded value, so the second loop and
                // the caller see the same two-decimal price.
                partida.PrecioUnitario = Math.Round(partida.PrecioUnitario, 2, MidpointRounding.AwayFromZero);

                var c = CalcularPartida(partida.Cantidad,
                               partida.PrecioUnitario,
                               partida.DescuentoPorcentaje,
                               partida.IvaPorcentaje);

                // The accumulated subtotal already has discounts removed, so the total adds only
                // VAT. Example: a base of 27.03 plus VAT of 4.32 gives 31.35. The discount sum is
                // stored for reference only.
                subtotalTotal += c.subtotal;
                descuentoTotal += c.descuentoMonto;
                ivaTotal += c.ivaMonto;
            }

            decimal importeTotal = subtotalTotal + ivaTotal;

            int idCotizacion;

            if (req.IdCotizacion.HasValue && req.IdCotizacion.Value > 0)
            {
                var sql = @"
UPDATE ECRMP_Cotizaciones
SET IdProspecto = @IdProspecto,
    NotasAdicionales = @NotasAdicionales,
    VigenciaDias = @VigenciaDias,
    Subtotal = @Subtotal,
    Descuento = @DescuentoTotal,
    Iva = @IvaTotal,
    ImporteTotal = @ImporteTotal,
    Origen = @Origen,
    FechaActualizacion = SYSDATETIME()
WHERE IdCotizacion = @IdCotizacion;";

                var result = await conn.ExecuteAsync(
                    sql,
                    new
                    {
                        IdCotizacion      = req.IdCotizacion.Value,
                        req.IdProspecto,
                        req.NotasAdicionales,
                        req.VigenciaDias,
                        Subtotal          = subtotalTotal,
                        DescuentoTotal    = descuentoTotal,
                        IvaTotal          = ivaTotal,
                        ImporteTotal      = importeTotal,
                        req.Origen
                    },
                    transaction: tx);

                // Fails when the id matches no row, and the catch rolls everything back.
                if (result != 1)
                {
                    throw new InvalidOperationException("No se pudo actualizar la cotización.");
                }

                // Deletes all existing lines because the loop below reinserts the full set from
                // the request.
                await conn.ExecuteAsync(
                    "DELETE FROM ECRMP_CotizacionesPartidas WHERE IdCotizacion = @id",
                    new { id = req.IdCotizacion.Value },
                    transaction: tx);

                idCotizacion = req.IdCotizacion.Value;
            }
            else
            {
                var sql = @"
INSERT INTO ECRMP_Cotizaciones
(
    IdProspecto,
    Estatus,
    NotasAdicionales,
    VigenciaDias,
    Subtotal,
    Descuento,
    Iva,
    ImporteTotal,
    CreadoPorUsuario,
    FechaCreacion,
    FechaActualizacion,
    Origen
)
VALUES
(
    @IdProspecto,
    'Borrador',
    @NotasAdicionales,
    @VigenciaDias,
    @Subtotal,
    @DescuentoTotal,
    @IvaTotal,
    @ImporteTotal,
    @CreadoPor,
    SYSDATETIME(),
    SYSDATETIME(),
    @Origen
);

SELECT CAST(SCOPE_IDENTITY() AS int);";

                // SCOPE_IDENTITY in the same batch returns the id generated by this insert.
                idCotizacion = await conn.ExecuteScalarAsync<int>(
                    sql,
                    new
                    {
                        req.IdProspecto,
                        Subtotal           = subtotalTotal,
                        DescuentoTotal     = descuentoTotal,
                        IvaTotal           = ivaTotal,
                        ImporteTotal       = importeTotal,
                        CreadoPor          = usuario,
                        req.NotasAdicionales,
                        req.VigenciaDias,
                        req.Origen
                    },
                    transaction: tx);

                // Only new quotes get CuponVigenteHasta, set 90 days after today's server date.
                // Updates keep the value they already have.
                await conn.ExecuteAsync(
                    "UPDATE dbo.ECRMP_Cotizaciones " +
                    "SET CuponVigenteHasta = DATEADD(day, 90, CAST(GETDATE() AS date)) " +
                    "WHERE IdCotizacion = @id",
                    new { id = idCotizacion },
                    transaction: tx);
            }

            // Licencias que no pertenecen a esta empresa se descartan (se guardan sin licencia).
            if (_log != null)
                foreach (var z in idsLicencia.Where(z => !licValidas.Contains(z)))
                    _log.LogWarning("Cotización {Cot}: licencia {Lic} descartada (no pertenece al prospecto {Prs}).", idCotizacion, z, req.IdProspecto);

            // Recomputes each line with the already rounded price, giving the same values that
            // were summed into the header.
            foreach (var partida in req.Partidas)
            {
                var component = CalcularPartida(
                    partida.Cantidad,
                    partida.PrecioUnitario,
                    partida.DescuentoPorcentaje,
                    partida.IvaPorcentaje);

                int? idLicenciaPersistir = null;
                // A license not confirmed for the prospect's company is stored as null instead of
                // failing the save.
                if (partida.IdLicencia is int idLic && licValidas.Contains(idLic))
                {
                    idLicenciaPersistir = idLic;
                }

                var sqlPartida = @"
INSERT INTO ECRMP_CotizacionesPartidas
(
    IdCotizacion,
    ProductID,
    CodigoProducto,
    Descripcion,
    Cantidad,
    PrecioUnitario,
    DescuentoPorcentaje,
    DescuentoImporte,
    Subtotal,
    IvaPorcentaje,
    IvaImporte,
    IdLicencia,
    Comentario
)
VALUES
(
    @IdCotizacion,
    @ProductID,
    @CodigoProducto,
    @Descripcion,
    @Cantidad,
    @PrecioUnitario,
    @DescuentoPorcentaje,
    @DescuentoImporte,
    @Subtotal,
    @IvaPorcentaje,
    @IvaImporte,
    @IdLicencia,
    @Comentario
);";

                await conn.ExecuteAsync(
                    sqlPartida,
                    new
                    {
                        IdCotizacion        = idCotizacion,
                        partida.ProductID,
                        partida.CodigoProducto,
                        partida.Descripcion,
                        partida.Cantidad,
                        PrecioUnitario      = component.precioUnitario,
                        DescuentoPorcentaje = component.descuentoPorcentaje,
                        DescuentoImporte    = component.descuentoMonto,
                        Subtotal            = component.subtotal,
                        IvaPorcentaje       = component.ivaPorcentaje,
                        IvaImporte          = component.ivaMonto,
                        IdLicencia          = idLicenciaPersistir,
                        Comentario          = string.IsNullOrWhiteSpace(partida.Comentario)
                                              ? null
                                              : partida.Comentario.Trim()
                    },
                    transaction: tx);
            }

            // Origen is trimmed and compared without case, and null counts as empty, so only
            // "Landing" skips scheduling. The procedure runs inside the transaction, so if it
            // fails the save is rolled back.
            if (!string.Equals((req.Origen ?? "").Trim(), "Landing", StringComparison.OrdinalIgnoreCase))
            {
                await conn.ExecuteAsync(
                    "EXEC crmp_programar_llamada @idProsp",
                    new { idProsp = req.IdProspecto }, tx);
            }

            tx.Commit();
            return idCotizacion;
        }
        catch
        {
            // Rolls back and rethrows the original exception, so callers see the real error and no
            // partial quote remains.
            tx.Rollback();
            throw;
        }
    }

    public async Task EliminarAsync(int id, string soloDe = null)
    {
        using var conn = _db.OpenConnection();

        // The status is read without the owner filter. A missing quote yields null here and passes
        // the check, and the deletes then affect nothing.
        var estatus = await conn.ExecuteScalarAsync<string>(
            "SELECT Estatus FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id",
            new { id });

        if (estatus == "Aprobada")
            throw new InvalidOperationException("No se puede eliminar una cotización aprobada.");

        // Line items are deleted before the header so that no lines are left pointing at a removed
        // quote. Both deletes apply the same owner filter.
        await conn.ExecuteAsync(
            @"DELETE cp FROM ECRMP_CotizacionesPartidas cp
              JOIN ECRMP_Cotizaciones c ON c.IdCotizacion = cp.IdCotizacion
              LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
              WHERE cp.IdCotizacion = @id
                AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)",
            new { id, soloDe });
        await conn.ExecuteAsync(
            @"DELETE c FROM ECRMP_Cotizaciones c
              LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
              WHERE c.IdCotizacion = @id
                AND (@soloDe IS NULL OR p.CreadoPorIdUsuario = @soloDe)",
            new { id, soloDe });
    }

    public async Task<string> DuenoDeAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // The inner join returns null when either the quote or its prospect row is missing.
        return await conn.QueryFirstOrDefaultAsync<string>(
            @"SELECT p.CreadoPorIdUsuario FROM ECRMP_Cotizaciones c
              JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
              WHERE c.IdCotizacion = @id", new { id });
    }

    // ¿El prospecto pertenece al que inicia sesión? (supervisor: siempre true)
    public async Task<bool> ProspectoEsDeAsync(int idProspecto, string soloDe)
    {
        // A null soloDe means no ownership restriction. Non-positive ids are rejected without a
        // query.
        if (soloDe == null) return true;            // supervisor
        if (idProspecto <= 0) return false;
        using var conn = _db.OpenConnection();
        // True only when exactly one prospect has this id and was created by the given user.
        return (await conn.ExecuteScalarAsync<int>(
            @"SELECT COUNT(*) FROM ECRMP_Prospectos
              WHERE IdProspecto = @p AND CreadoPorIdUsuario = @u",
            new { p = idProspecto, u = soloDe })) == 1;
    }

    // Devuelve el IdProspecto ligado, o null si la cotización no existe.
    public async Task<int?> AceptarAsync(int id)
    {
        // Reads the linked prospect only and changes no status. Null means no quote row, or a
        // quote whose IdProspecto is null.
        using var conn = _db.OpenConnection();
        var idProspecto = await conn.QueryFirstOrDefaultAsync<int?>(
            "SELECT IdProspecto FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id", new { id });
        if (idProspecto == null) return null;
        return idProspecto;
    }

    /// <summary>
    /// Returns the number of rows updated, so 0 means the quote does not exist. The status text is
    /// written exactly as given.
    /// </summary>
    public async Task<int> CambiarEstatusAsync(int id, string nuevoEstatus)
    {
        using var conn = _db.OpenConnection();
        var n = await conn.ExecuteAsync(
            "UPDATE ECRMP_Cotizaciones SET Estatus = @e WHERE IdCotizacion = @id", new { id, e = nuevoEstatus });

        if (n > 0)
        {
            // Scheduling runs after the update commits on its own, and errors are swallowed, so
            // the status change stands even if the procedure fails.
            try
            {
                var idProspecto = await conn.ExecuteScalarAsync<int?>(
                    "SELECT IdProspecto FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id", new { id });
                if (idProspecto is int idProsp && idProsp > 0)
                    await conn.ExecuteAsync(
                        "EXEC crmp_programar_llamada @idProsp",
                        new { idProsp });
            }
            catch
            {
                // Un fallo aquí no rompe el cambio de estatus.
            }
        }
        return n;
    }

    public async Task<IEnumerable<ProspectoBusquedaDto>> BuscarProspectosAsync(string q, string soloDe)
    {
        using var conn = _db.OpenConnection();
        // Returns at most 20 prospects, matching part of the name or the exact id, phone or mobile
        // with spaces trimmed. A null or empty q builds the pattern "%%", which matches every
        // non-null name, so any 20 owned prospects come back in name order.
        return await conn.QueryAsync<ProspectoBusquedaDto>(
            @"SELECT TOP 20 IdProspecto, NombreRazon, Estado, Telefono, CelularPersonal
              FROM ECRMP_Prospectos
              WHERE (NombreRazon LIKE @like
                 OR CAST(IdProspecto AS varchar) = @q
                 OR LTRIM(RTRIM(Telefono)) = @q
                 OR LTRIM(RTRIM(CelularPersonal)) = @q)
                AND (@soloDe IS NULL OR CreadoPorIdUsuario = @soloDe)
              ORDER BY NombreRazon",
            new { q = q ?? "", like = "%" + q + "%", soloDe });
    }
}
