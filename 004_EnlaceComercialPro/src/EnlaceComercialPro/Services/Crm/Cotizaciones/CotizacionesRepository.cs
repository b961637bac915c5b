/*
 * Stores quotes as a header row plus line rows and reads them back for listing, detail and PDF
 * rendering. GuardarAsync is the only method that groups its statements in a transaction. It
 * recomputes the total and each line subtotal from quantity and unit price, inserts or updates the
 * header, replaces all lines, and commits everything together. Listing and detail reads left-join
 * the prospect table for the client's name and company. The remaining methods issue plain updates
 * and deletes by id.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Cotizaciones
{
    /// <summary>
    /// Repositorio de cotizaciones.
    /// Viven en ECRMP_Cotizaciones + ECRMP_Cotizaciones_Partidas.
    /// </summary>
    public class CotizacionesRepository : ICotizacionesRepository
    {
        private readonly ICrmDbContext _db;

        public CotizacionesRepository(ICrmDbContext db)
        {
            _db = db;
        }

        /// <summary>
        /// A blank estatus or texto disables that filter. texto is wrapped in % wildcards and
        /// matched against folio, prospect name or prospect company. The newest quotes come first.
        /// </summary>
        public async Task<IEnumerable<Cotizacion>> ListarAsync(string? estatus, string? texto)
        {
            using var c = _db.OpenConnection();
            const string sql = @"
                SELECT c.IdCotizacion, c.IdProspecto, c.FolioWeb, c.FechaCreacion, c.ImporteTotal,
                       c.Estatus, c.CreadoPor, c.NotasAdicionales, c.VigenciaDias,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_Cotizaciones c
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                WHERE (@estatus IS NULL OR c.Estatus = @estatus)
                  AND (@texto IS NULL OR c.FolioWeb LIKE @likeTexto OR p.Nombre LIKE @likeTexto OR p.Empresa LIKE @likeTexto)
                ORDER BY c.FechaCreacion DESC";

            return await c.QueryAsync<Cotizacion>(sql, new
            {
                estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = $"%{texto}%"
            });
        }

        public async Task<CotizacionDetalle?> GetDetalleAsync(int id)
        {
            using var c = _db.OpenConnection();

            const string cabSql = @"
                SELECT c.IdCotizacion, c.IdProspecto, c.FolioWeb, c.FechaCreacion, c.ImporteTotal,
                       c.Estatus, c.CreadoPor, c.NotasAdicionales, c.VigenciaDias,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_Cotizaciones c
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                WHERE c.IdCotizacion = @id";

            const string partSql = @"
                SELECT IdPartida, IdCotizacion, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal
                FROM ECRMP_Cotizaciones_Partidas
                WHERE IdCotizacion = @id
                ORDER BY IdPartida";

            // Lines are only queried when the header exists. They come back ordered by IdPartida,
            // which is the order the PDF service numbers them from 1.
            var cab = await c.QueryFirstOrDefaultAsync<Cotizacion>(cabSql, new { id });
            if (cab == null) return null;

            var partidas = (await c.QueryAsync<CotizacionPartida>(partSql, new { id })).ToList();
            return new CotizacionDetalle { Cabecera = cab, Partidas = partidas };
        }

        public async Task<int> GuardarAsync(CotizacionReq req, string usuario)
        {
            // El ImporteTotal se calcula en backend desde las partidas (nunca confiar en lo que
            // mande el front, podría estar desactualizado si el usuario no salió del input).
            decimal importeTotal = 0m;
            // The total excludes VAT: 2 × 150.00 plus 1 × 99.50 gives 399.50, and an empty
            // Partidas list saves a total of 0.
            foreach (var p in req.Partidas)
                importeTotal += (p.Cantidad * p.PrecioUnitario);

            using var c = _db.OpenConnection();
            // BeginTransaction needs an open connection, so the connection is opened here if
            // OpenConnection returned it closed.
            if (c.State != System.Data.ConnectionState.Open) c.Open();
            // Every command below passes tx, so header and lines commit together or not at all.
            using var tx = c.BeginTransaction();

            try
            {
                int idCot;

                // A positive IdCotizacion updates that quote; a null, zero or negative id creates
                // a new one.
                if (req.IdCotizacion.HasValue && req.IdCotizacion.Value > 0)
                {
                    const string updCab = @"
                        UPDATE ECRMP_Cotizaciones SET
                            IdProspecto = @IdProspecto, NotasAdicionales = @NotasAdicionales,
                            VigenciaDias = @VigenciaDias, ImporteTotal = @ImporteTotal
                        WHERE IdCotizacion = @IdCotizacion";
                    // FolioWeb, Estatus, CreadoPor and FechaCreacion are not part of this update,
                    // so they keep the values written at creation.
                    await c.ExecuteAsync(updCab, new
                    {
                        req.IdProspecto,
                        req.NotasAdicionales,
                        req.VigenciaDias,
                        ImporteTotal = importeTotal,
                        IdCotizacion = req.IdCotizacion.Value
                    }, tx);

                    // Simplicidad: borrar y recrear partidas.
                    await c.ExecuteAsync(
                        "DELETE FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @id",
                        new { id = req.IdCotizacion.Value }, tx);

                    idCot = req.IdCotizacion.Value;
                }
                else
                {
                    // New quotes start with status VIGENTE and a NULL folio, because the folio
                    // depends on the identity that OUTPUT INSERTED.IdCotizacion returns.
                    const string insCab = @"
                        INSERT INTO ECRMP_Cotizaciones
                            (IdProspecto, FolioWeb, FechaCreacion, ImporteTotal, Estatus, CreadoPor, NotasAdicionales, VigenciaDias)
                        OUTPUT INSERTED.IdCotizacion
                        VALUES (@IdProspecto, NULL, GETDATE(), @ImporteTotal, 'VIGENTE', @CreadoPor, @NotasAdicionales, @VigenciaDias)";
                    // The returned id feeds the folio update below. For example, id 42 gives
                    // 'COT-' + RIGHT('0000042', 5) = COT-00042, the same format the PDF service
                    // uses when FolioWeb is null.
                    idCot = await c.ExecuteScalarAsync<int>(insCab, new
                    {
                        req.IdProspecto,
                        ImporteTotal = importeTotal,
                        CreadoPor = usuario,
                        req.NotasAdicionales,
                        req.VigenciaDias
                    }, tx);

                    // Folio "COT-XXXXX" calculado con el IdCotizacion recién insertado (único, monotónico).
                    await c.ExecuteAsync(
                        "UPDATE ECRMP_Cotizaciones SET FolioWeb = 'COT-' + RIGHT('00000' + CAST(@id AS varchar(10)), 5) WHERE IdCotizacion = @id",
                        new { id = idCot }, tx);
                }

                // Lines are inserted one statement each, in request order. On update they replace
                // the rows deleted above, so line ids change on every save.
                foreach (var p in req.Partidas)
                {
                    const string insPart = @"
                        INSERT INTO ECRMP_Cotizaciones_Partidas
                            (IdCotizacion, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, Subtotal)
                        VALUES (@IdCotizacion, @CodigoProducto, @Descripcion, @Cantidad, @PrecioUnitario, @Subtotal)";
                    // Subtotal is recomputed here from quantity and unit price, so line subtotals
                    // always add up to the header's ImporteTotal.
                    await c.ExecuteAsync(insPart, new
                    {
                        IdCotizacion = idCot,
                        p.CodigoProducto,
                        p.Descripcion,
                        p.Cantidad,
                        p.PrecioUnitario,
                        Subtotal = p.Cantidad * p.PrecioUnitario
                    }, tx);
                }

                tx.Commit();
                return idCot;
            }
            catch
            {
                // Rolls back the header change, the line deletion and any lines already inserted,
                // then rethrows to the caller.
                tx.Rollback();
                throw;
            }
        }

        /// <summary>
        /// Lines are deleted before the header row; an unknown id deletes nothing and raises no
        /// error.
        /// </summary>
        public async Task EliminarAsync(int id)
        {
            using var c = _db.OpenConnection();
            await c.ExecuteAsync("DELETE FROM ECRMP_Cotizaciones_Partidas WHERE IdCotizacion = @id", new { id });
            await c.ExecuteAsync("DELETE FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id", new { id });
        }

        /// <summary>
        /// Writes nuevoEstatus exactly as given, with no check against a list of values; an unknown
        /// id updates no row.
        /// </summary>
        public async Task CambiarEstatusAsync(int id, string nuevoEstatus)
        {
            using var c = _db.OpenConnection();
            await c.ExecuteAsync(
                "UPDATE ECRMP_Cotizaciones SET Estatus = @e WHERE IdCotizacion = @id",
                new { id, e = nuevoEstatus });
        }
    }
}
