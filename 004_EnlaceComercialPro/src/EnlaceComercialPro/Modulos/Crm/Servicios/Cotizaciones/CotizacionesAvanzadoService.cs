/*
 * Implements the quote workflow over SQL Server through Dapper, opening a fresh connection per
 * call from the injected context. New versions and merges run inside one transaction each and roll
 * back on any error. A new version copies the original's lines at a discounted price and
 * recomputes the totals. The approval gate applies the first matching rule in Orden order, moves
 * the quote into or out of PENDIENTE_APROBACION and can notify the approver. Public links only
 * work from BORRADOR and use a random URL-safe token, which is the same key that
 * ObtenerPorHashAsync and the client-response log use.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    /// <summary>
    /// Holds no state beyond the two injected services, so concurrent calls share nothing in memory
    /// and only meet in the database.
    /// </summary>
    public class CotizacionesAvanzadoService : ICotizacionesAvanzadoService
    {
        private readonly ICrmDbContext _db;
        /// <summary>
        /// May be null. The approval gate then still changes status but sends no notice.
        /// </summary>
        private readonly INotificacionesService _notif;

        public CotizacionesAvanzadoService(ICrmDbContext db, INotificacionesService? notif = null)
        {
            _db = db;
            _notif = notif;
        }

        /// <summary>
        /// Filters on IdCotizacion alone, so rows that only share the IdCotizacionPadre are not
        /// matched here.
        /// </summary>
        public async Task<IEnumerable<VersionCotizacionDto>> ListarVersionesAsync(int idCotizacion)
        {
            using var conn = _db.OpenConnection();
            return await conn.QueryAsync<VersionCotizacionDto>(@"SELECT IdCotizacion, Folio, FechaEmision, IdEstatus, IdOportunidad, IdPresupuesto, Asunto, Razon, Vigencia, NuevoDescuentoPorcentaje, NuevaVersion, Total, Usuario FROM Cotizacion WHERE IdCotizacion = @id", new { id = idCotizacion });
        }

        /// <summary>
        /// Builds the new version in memory from the original's lines, then writes the header and
        /// the copied lines in one transaction. The original quote and its lines are never
        /// modified.
        /// </summary>
        public async Task<int> CrearNuevaVersionAsync(int idCotizacion, CrearVersionReq req, string usuario)
        {
            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                var orig = await conn.QueryFirstOrDefaultAsync<dynamic>(@"SELECT * FROM Cotizacion WHERE IdCotizacion = @id", new { id = idCotizacion }, transaction: tx);
                if (orig == null) throw new ArgumentException("Cotización original no existe");
                if (string.Equals((string)orig.IdEstatus, "ELIMINADO", StringComparison.OrdinalIgnoreCase)) throw new InvalidOperationException("No se puede versionar una cotización eliminada");

                // Versions are grouped under a root: the original's parent, or the original itself
                // when it has no parent. The max and the active check below both use that root.
                int? padre = (int?)orig.IdCotizacionPadre ?? idCotizacion;
                // With versions 1 and 2 under root 7, maxNv is 2 and the new row gets 3. A family
                // with no NuevaVersion values yet starts at 1.
                var maxNv = await conn.ExecuteScalarAsync<int>(@"SELECT ISNULL(MAX(NuevaVersion),0) FROM Cotizacion WHERE (IdCotizacionPadre = @r OR IdCotizacion = @r) AND IdEstatus <> N'ELIMINADO'", new { r = padre }, transaction: tx);
                var nvNueva = maxNv + 1;

                var activa = await conn.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM Cotizacion WHERE (IdCotizacionPadre = @r OR IdCotizacion = @r) AND Activo = 1 AND IdEstatus <> N'ELIMINADO'", new { r = padre }, transaction: tx);
                // The row inserted below is itself Activo = 1, so a second call on the same family
                // fails until that version is retired.
                if (activa > 0) throw new InvalidOperationException("Ya existe una versión activa; debe retirarla antes de crear una nueva");

                decimal newDesc = req.NuevoDescuentoPorcentaje ?? 0;
                // The percentage is clamped to 0–100 and a missing value means no discount. For
                // example, -5 becomes 0 and 120 becomes 100, which gives a factor of 0 and zero
                // unit prices.
                if (newDesc < 0) newDesc = 0;
                if (newDesc > 100) newDesc = 100;
                // A 15% discount gives a factor of 0.85, so a unit price of 200 goes into
                // CalcularLinea as 170. The line's own discount percentage is then applied on top
                // of that.
                decimal factor = (1 - newDesc / 100m);

                var partidas = (await conn.QueryAsync<CotizacionPartida>(@"SELECT * FROM CotizacionPartida WHERE IdCotizacion = @id", new { id = idCotizacion }, transaction: tx)).ToList();
                decimal sub = 0, iv = 0, dc = 0;
                // Each in-memory line is overwritten with the values CalcularLinea returns. The
                // same objects are inserted under the new id later, so the stored lines match the
                // totals summed here.
                foreach (var p in partidas)
                {
                    var (precioUnit, descPct, descImp, subtotal, ivaPct, ivaImp) = CotizacionesRepository.CalcularPartida(
                        p.Cantidad, p.PrecioUnitario * factor, p.DescuentoPorcentaje, p.IvaPorcentaje);
                    p.PrecioUnitario = precioUnit;
                    p.DescuentoPorcentaje = descPct;
                    p.DescuentoImporte = descImp;
                    p.Subtotal = subtotal;
                    p.IvaImporte = ivaImp;
                    p.IvaPorcentaje = ivaPct;
                    sub += p.Subtotal;
                    iv += p.IvaImporte;
                    dc += p.DescuentoImporte;
                }
                // The total is subtotal plus IVA. The discount sum is kept separately as
                // DescuentoImporte and is not subtracted again.
                var total = sub + iv;

                int idProspecto = (int)orig.IdProspecto;
                // The clamped percentage is written both as DescuentoPorcentaje and as
                // NuevoDescuentoPorcentaje. The latter is the value EvaluarAprobacionAsync reads
                // when checking discount rules. Observaciones is kept when the request gives no
                // reason.
                int newId = await conn.ExecuteScalarAsync<int>(@"INSERT INTO Cotizacion (IdCotizacionPadre, IdProspecto, Version, Activo, FechaEmision, DescuentoPorcentaje, DescuentoImporte, Subtotal, Importe, Iva, Total, IdEstatus, Observaciones, Usuario, FechaActualizado, Vigencia, NuevoDescuentoPorcentaje) OUTPUT INSERTED.IdCotizacion VALUES (@Raiz, @IdProspecto, @Version, 1, GETDATE(), @Descuento, @DescuentoTotal, @Subtotal, @Subtotal, @IvaTotal, @ImporteTotal, N'BORRADOR', @Notas, @Usuario, GETDATE(), @Vigencia, @Descuento)", new {
                    IdProspecto = idProspecto,
                    Subtotal = sub,
                    DescuentoTotal = dc,
                    IvaTotal = iv,
                    ImporteTotal = total,
                    Usuario = usuario,
                    Notas = req.Razon ?? (string)orig.Observaciones,
                    Vigencia = (int)orig.Vigencia,
                    Version = nvNueva,
                    Raiz = padre,
                    Descuento = newDesc
                }, transaction: tx);

                // Records the version number in NuevaVersion too, since that column is what the
                // max query above reads for the next version.
                await conn.ExecuteAsync(@"UPDATE Cotizacion SET NuevaVersion = @v, FechaActualizado = GETDATE() WHERE IdCotizacion = @id", new { id = newId, v = nvNueva }, transaction: tx);

                foreach (var p in partidas)
                {
                    await conn.ExecuteAsync(@"INSERT INTO CotizacionPartida (IdCotizacion, ProductID, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, DescuentoPorcentaje, DescuentoImporte, Subtotal, IvaPorcentaje, IvaImporte, IdLicencia, Comentario) VALUES (@IdCotizacion, @ProductID, @CodigoProducto, @Descripcion, @Cantidad, @PrecioUnitario, @DescuentoPorcentaje, @DescuentoImporte, @Subtotal, @IvaPorcentaje, @IvaImporte, @IdLicencia, @Comentario)", new { IdCotizacion = newId, ProductID = p.ProductID, CodigoProducto = p.CodigoProducto, Descripcion = p.Descripcion, Cantidad = p.Cantidad, PrecioUnitario = p.PrecioUnitario, DescuentoPorcentaje = p.DescuentoPorcentaje, DescuentoImporte = p.DescuentoImporte, Subtotal = p.Subtotal, IvaPorcentaje = p.IvaPorcentaje, IvaImporte = p.IvaImporte, IdLicencia = p.IdLicencia, Comentario = p.Comentario }, transaction: tx);
                }
                tx.Commit();
                return newId;
            }
            catch { tx.Rollback(); throw; }
        }

        public async Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync()
        {
            using var conn = _db.OpenConnection();
            return await conn.QueryAsync<AprobacionReglaDto>(@"SELECT IdRegla, Nombre, DescuentoMin, DescuentoMax, MontoMin, MontoMax, AprobadorUsuario, EmailAprobador, NotificarAprobador, Orden, Activo AS Activa FROM CotizacionAprobacionRegla");
        }

        /// <summary>
        /// Rules are tried in ascending Orden and the first match wins. The third tuple element
        /// carries the matching rule's Nombre, which AplicarGateAprobacionAsync uses as the rule
        /// name.
        /// </summary>
        public async Task<(bool Requiere, string? Usuario, string? Email)> EvaluarAprobacionAsync(int idCotizacion)
        {
            using var conn = _db.OpenConnection();
            var orig = await conn.QueryFirstOrDefaultAsync<dynamic>(@"SELECT Total, NuevoDescuentoPorcentaje FROM Cotizacion WHERE IdCotizacion = @id", new { id = idCotizacion });
            if (orig == null) return (false, null, "Cotización no existe");
            decimal total = (decimal)orig.Total;
            decimal? descPct = (decimal?)orig.NuevoDescuentoPorcentaje;
            var reglas = await ListarReglasAprobacionAsync();
            foreach (var r in reglas.Where(x => x.Activa).OrderBy(x => x.Orden))
            {
                // A missing bound is open on that side. MontoMin 10000 with no MontoMax matches
                // any total of 10000 or more.
                bool aplicaMonto = (r.MontoMin == null || total >= r.MontoMin) && (r.MontoMax == null || total <= r.MontoMax);
                bool aplicaDesc = r.DescuentoMin == null || (descPct != null && descPct >= r.DescuentoMin);
                // A rule's amount test counts only when it has at least one amount bound. The
                // discount test is ORed in when DescuentoMin is set. Take MontoMin 100000,
                // DescuentoMin 20, total 50000 and discount 25: the amount part fails, the
                // discount part passes, so the rule applies. A quote with no discount never meets
                // a DescuentoMin. A rule with neither bound never matches.
                bool aplica = (r.MontoMin != null || r.MontoMax != null) && aplicaMonto;
                if (r.DescuentoMin != null) aplica |= aplicaDesc;
                if (aplica)
                {
                    return (true, r.AprobadorUsuario, r.Nombre);
                }
            }
            return (false, null, null);
        }

        /// <summary>
        /// Returns whether approval is required, whether or not a status change or notice happened.
        /// </summary>
        public async Task<bool> AplicarGateAprobacionAsync(int idCotizacion)
        {
            var (requiere, usuario, nombre) = await EvaluarAprobacionAsync(idCotizacion);
            using var conn = _db.OpenConnection();
            if (!requiere)
            {
                // Only a quote waiting for approval goes back to BORRADOR. Any other status is
                // left as it is.
                await conn.ExecuteAsync(@"UPDATE Cotizacion SET Estatus = 'BORRADOR' WHERE IdCotizacion = @id AND Estatus = 'PENDIENTE_APROBACION'", new { id = idCotizacion });
                return false;
            }
            var info = await conn.QueryFirstOrDefaultAsync<(string Estatus, string NombreCotizacion, decimal Total, string? Cliente)>(@"SELECT p.Estatus, p.NombreCotizacion, p.Total, p.Cliente FROM Cotizacion p WHERE p.IdCotizacion = @id", new { id = idCotizacion });
            // No notice is sent when the quote is already pending, so re-running the gate does not
            // repeat it. Closed statuses are excluded next.
            bool avisar = !string.Equals(info.Estatus, "PENDIENTE_APROBACION", StringComparison.OrdinalIgnoreCase);
            if (avisar)
            {
                var estatus = info.Estatus;
                avisar = !(estatus == "VENDIDO" || estatus == "RECHAZADA" || estatus == "ELIMINADO");
            }
            if (avisar)
            {
                await conn.ExecuteAsync(@"UPDATE Cotizacion SET Estatus = 'PENDIENTE_APROBACION' WHERE IdCotizacion = @id", new { id = idCotizacion });
                // Avisar al aprobador
                if (_notif != null && !string.IsNullOrEmpty(usuario))
                {
                    // A failed notification is ignored so it cannot undo the status change already
                    // written.
                    try
                    {
                        await _notif.EnviarAsync(usuario,
                            "Aprobación de cotización requerida",
                            "Se ha generado la cotización " + (info.NombreCotizacion ?? "#" + idCotizacion.ToString()) + " y requiere aprobación",
                            $"{info.Total:C} · Cliente: {info.Cliente ?? ""} · Regla: {nombre ?? ""}",
                            $"/Crm/Cotizaciones/Detalle/{idCotizacion}",
                            "Cotizaciones", "CotizacionAprobada", idCotizacion);
                    }
                    catch { }
                }
            }
            return true;
        }

        /// <summary>
        /// Stores the percentage as given, without clamping. This is the value the discount rules
        /// compare against.
        /// </summary>
        public async Task SetDescuentoEfectivoAsync(int idCotizacion, decimal descuentoPorcentaje)
        {
            using var conn = _db.OpenConnection();
            await conn.ExecuteAsync(@"UPDATE Cotizacion SET NuevoDescuentoPorcentaje = @d WHERE IdCotizacion = @id", new { d = descuentoPorcentaje, id = idCotizacion });
        }

        /// <summary>
        /// Approval puts the quote back in BORRADOR and records the approver. BORRADOR is the only
        /// status from which a public link can be issued.
        /// </summary>
        public async Task AprobarAsync(int idCotizacion, string usuario, string? comentario)
        {
            using var conn = _db.OpenConnection();
            await conn.ExecuteAsync(@"UPDATE Cotizacion SET Estatus = 'BORRADOR', Aprobador = @Usuario WHERE IdCotizacion = @id", new { id = idCotizacion, Usuario = usuario });
        }

        /// <summary>
        /// Returns true only when a row was updated. Refreshing the prospect's timestamp is
        /// best-effort, and its errors do not change the result.
        /// </summary>
        public async Task<bool> RechazarAsync(int idCotizacion, string usuario, string comentario)
        {
            using var conn = _db.OpenConnection();
            var rows = await conn.ExecuteAsync(@"UPDATE Cotizacion SET Estatus = 'RECHAZADA' WHERE IdCotizacion = @id", new { id = idCotizacion, Usuario = usuario, Comentario = comentario });
            if (rows > 0)
            {
                try
                {
                    var idProspecto = await conn.ExecuteScalarAsync<int?>(@"SELECT IdProspecto FROM Cotizacion WHERE IdCotizacion = @id", new { id = idCotizacion });
                    if (idProspecto.HasValue && idProspecto.Value > 0)
                    {
                        await conn.ExecuteAsync(@"UPDATE Prospecto SET FechaActualizado = GETDATE() WHERE IdProspecto = @idProsp", new { idProsp = idProspecto.Value });
                    }
                }
                catch { }
            }
            return rows > 0;
        }

        /// <summary>
        /// Reuses the stored token while it is unexpired unless regeneration is asked for.
        /// Otherwise it issues or renews the link and persists the token and its UTC expiry.
        /// </summary>
        public async Task<LinkPublicoCotizacionDto?> GenerarLinkPublicoAsync(int idCotizacion, bool regenerar = false)
        {
            using var conn = _db.OpenConnection();
            var orig = await conn.QueryFirstOrDefaultAsync<dynamic>(@"SELECT IdEstatus, Colaborador, Vigencia, LinkePublicoCot, LinkePublicoValido FROM Cotizacion WHERE IdCotizacion = @id", new { id = idCotizacion });
            if (orig == null) throw new InvalidOperationException("Cotización no existe");
            // Status is trimmed and upper-cased before the check, so " borrador" passes.
            string estatus = ((string)orig.IdEstatus ?? "").Trim().ToUpperInvariant();
            if (estatus != "BORRADOR") throw new InvalidOperationException(estatus == "PENDIENTE_APROBACION" ? "La cotización está pendiente de aprobación" : $"Estatus {estatus} no permite generar link público");
            if (Convert.ToInt32(orig.Colaborador) == 1) throw new InvalidOperationException("La cotización no permite generar link público");

            string? existing = (string)orig.LinkePublicoCot;
            DateTime? valido = (DateTime?)orig.LinkePublicoValido;
            int vigencia = orig.Vigencia != null ? Convert.ToInt32(orig.Vigencia) : 0;
            bool needNew = regenerar || string.IsNullOrEmpty(existing);
            if (needNew) existing = GenerarToken(16);
            // An existing token whose expiry has passed, or that has no expiry, is kept but gets a
            // fresh expiry below.
            if (!needNew && valido != null && valido > DateTime.UtcNow)
            {
                return new LinkPublicoCotizacionDto { HashUnico = existing, UrlPublica = $"/Crm/c/{existing}", ExpiraEn = valido.Value };
            }
            // The expiry is Vigencia days from now, or 365 days when Vigencia is missing or not
            // positive. For example, Vigencia 30 gives now plus 30 days.
            DateTime expira = DateTime.UtcNow.AddDays(vigencia > 0 ? vigencia : 365);
            await conn.ExecuteAsync(@"UPDATE Cotizacion SET LinkePublicoCot = @h, LinkePublicoValido = @e WHERE IdCotizacion = @id", new { id = idCotizacion, h = existing, e = expira });
            return new LinkPublicoCotizacionDto { HashUnico = existing, UrlPublica = $"/Crm/c/{existing}", ExpiraEn = expira };
        }

        /// <summary>
        /// Logs a client's answer to a public link. Any failure, including opening the connection,
        /// is ignored, so callers are never told the row was not saved.
        /// </summary>
        public async Task RegistrarRespuestaPublicaAsync(int idCotizacion, string accion, string? nombre, string? ip, string? userAgent, string? hash, string folio, decimal importe, bool consentimiento)
        {
            try
            {
                using var conn = _db.OpenConnection();
                await conn.ExecuteAsync(@"INSERT INTO CotizacionRespuestaPublica (IdCotizacion, Accion, Nombre, IpAddress, UserAgent, Hash, Folio, Importe, Consentimiento, Fecha) VALUES (@idCotizacion, @accion, @nombre, @ip, @userAgent, @hash, @folio, @importe, @consentimiento, GETDATE())", new { idCotizacion, accion, nombre, ip, userAgent, hash, folio, importe, consentimiento });
            }
            catch { }
        }

        /// <summary>
        /// Looks the quote up by token and returns null when none matches. The lines are loaded
        /// with a second query.
        /// </summary>
        public async Task<CotizacionDetalle?> ObtenerPorHashAsync(string hash)
        {
            using var conn = _db.OpenConnection();
            var cab = await conn.QueryFirstOrDefaultAsync<Cotizacion>(@"SELECT * FROM Cotizacion WHERE LinkePublicoCot = @h", new { h = hash });
            if (cab == null) return null;
            var partidas = await conn.QueryAsync<CotizacionPartida>(@"SELECT * FROM CotizacionPartida WHERE IdCotizacion = @id", new { id = cab.IdCotizacion });
            return new CotizacionDetalle { Cabecera = cab, Partidas = new List<CotizacionPartida>(partidas) };
        }

        /// <summary>
        /// Both argument checks run before a connection is opened. Every origin is then marked as
        /// merged into the destination, its lines are copied there, and the destination totals are
        /// recomputed, all in one transaction.
        /// </summary>
        public async Task<int> UnificarAsync(UnificarCotizacionesReq req, string usuario)
        {
            if (req.IdsOrigen == null || req.IdsOrigen.Count == 0) throw new ArgumentException("Debe indicar al menos una cotización origen");
            if (req.IdsOrigen.Contains(req.IdCotizacionDestino)) throw new ArgumentException("El destino no puede ser también origen");
            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                var dest = await conn.QueryFirstOrDefaultAsync<dynamic>(@"SELECT * FROM Cotizacion WHERE IdCotizacion = @id", new { id = req.IdCotizacionDestino }, transaction: tx);
                if (dest == null) throw new ArgumentException("Cotización destino no existe");
                // The destination must be a draft that has not itself been merged into another
                // quote.
                if ((string)dest.IdEstatus != "BORRADOR" || dest.IdCotizacionRelacionada != null) throw new ArgumentException("Destino no unificable");

                int idProspecto = dest.IdProspecto == null ? 0 : Convert.ToInt32(dest.IdProspecto);
                // Dapper expands the list for IN. ISNULL makes quotes with no prospect count as
                // prospect 0, so they match a destination that also has none.
                var distintos = await conn.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM Cotizacion WHERE IdCotizacion IN @ids AND ISNULL(IdProspecto, 0) <> @p", new { ids = req.IdsOrigen, p = idProspecto }, transaction: tx);
                if (distintos > 0) throw new ArgumentException("Las cotizaciones origen deben pertenecer al mismo prospecto que el destino");

                foreach (var origId in req.IdsOrigen)
                {
                    // The conditional update is the guard: it marks the origin only if it is still
                    // an unmerged draft. Anything other than exactly one row rolls back the whole
                    // merge. An id listed twice fails on its second pass because the first pass
                    // set IdCotizacionRelacionada.
                    var marcadas = await conn.ExecuteAsync(@"UPDATE Cotizacion SET IdCotizacionRelacionada = @dest, Activo = 0, FechaActualizado = GETDATE() WHERE IdCotizacion = @origen AND IdEstatus = N'BORRADOR' AND IdCotizacionRelacionada IS NULL", new { dest = req.IdCotizacionDestino, origen = origId }, transaction: tx);
                    if (marcadas != 1) throw new ArgumentException($"Cotización {origId} no unificable");
                    // Lines are copied with their stored amounts, without recalculation.
                    await conn.ExecuteAsync(@"INSERT INTO CotizacionPartida (IdCotizacion, ProductID, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, DescuentoPorcentaje, DescuentoImporte, Subtotal, IvaPorcentaje, IvaImporte, IdLicencia, Comentario) SELECT @dest, ProductID, CodigoProducto, Descripcion, Cantidad, PrecioUnitario, DescuentoPorcentaje, DescuentoImporte, Subtotal, IvaPorcentaje, IvaImporte, IdLicencia, Comentario FROM CotizacionPartida WHERE IdCotizacion = @origen", new { dest = req.IdCotizacionDestino, origen = origId }, transaction: tx);
                    await conn.ExecuteAsync(@"INSERT INTO CotizacionUnificacion (IdCotizacionDestino, IdCotizacionOrigen, Razon, Usuario, Fecha) VALUES (@dest, @origen, @razon, @usuario, GETDATE())", new { dest = req.IdCotizacionDestino, origen = origId, razon = req.Razon, usuario }, transaction: tx);
                }

                // The totals are summed over all of the destination's lines, its own plus the
                // copied ones.
                var totals = await conn.QueryFirstAsync<dynamic>(@"SELECT SUM(Subtotal) AS Sub, SUM(IvaImporte) AS Iva, SUM(DescuentoImporte) AS DescTot FROM CotizacionPartida WHERE IdCotizacion = @id", new { id = req.IdCotizacionDestino }, transaction: tx);
                decimal sub = Convert.ToDecimal(totals.Sub), iv = Convert.ToDecimal(totals.Iva), desc = Convert.ToDecimal(totals.DescTot);
                await conn.ExecuteAsync(@"UPDATE Cotizacion SET Subtotal = @sub, Importe = @sub, Iva = @iva, Total = @sub + @iva, DescuentoImporte = @descTot WHERE IdCotizacion = @id", new { id = req.IdCotizacionDestino, sub, iva = iv, descTot = desc }, transaction: tx);

                tx.Commit();
                return req.IdCotizacionDestino;
            }
            catch { tx.Rollback(); throw; }
        }

        /// <summary>
        /// Uses a cryptographic RNG. Sixteen bytes encode to 24 Base64 characters; dropping the two
        /// '=' padding characters leaves 22, with '+' and '/' swapped for '-' and '_' so the token
        /// fits in a URL path.
        /// </summary>
        private static string GenerarToken(int bytes)
        {
            using var rng = RandomNumberGenerator.Create();
            var buf = new byte[bytes];
            rng.GetBytes(buf);
            return Convert.ToBase64String(buf).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }
    }
}
