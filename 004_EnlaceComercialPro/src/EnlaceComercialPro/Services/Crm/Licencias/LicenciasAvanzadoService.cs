/*
 * Extends licenses after their creation, covering renewal, transfer to another company, status
 * change, catalog listing, certificate upload and projected income. Every database call opens its
 * own connection from the injected context. Renewal, transfer and status change each run their
 * read, update and history insert inside one transaction, rolling back and rethrowing on any
 * failure. The certificate upload writes the file to disk first, then stores its path on the
 * license and logs a movement. Renewal and transfer return the new movement's identity, read
 * through an OUTPUT clause.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Services.Crm.Licencias
{
    /// <summary>
    /// Operaciones avanzadas de licencias: renovación, transferencia,
    /// cambio de estatus, catálogo, certificados y proyección financiera.
    /// Cada cambio importante genera una entrada en ECRMP_LicenciasMovimientos.
    /// </summary>
    public class LicenciasAvanzadoService : ILicenciasAvanzadoService
    {
        /// <summary>
        /// Connection factory shared by all methods; each call disposes the connection it opens.
        /// </summary>
        private readonly ICrmDbContext _db;
        /// <summary>
        /// Fixed folder where uploaded certificates are stored; the full path of each saved file
        /// ends up in the license's RutaCertificado column.
        /// </summary>
        private const string CarpetaCertificados = @"C:\EnlaceComercialPro\Certificados";

        public LicenciasAvanzadoService(ICrmDbContext db)
        {
            _db = db;
        }

        /// <summary>
        /// Returns the history of a license, newest first; an unknown id yields an empty sequence
        /// rather than an error.
        /// </summary>
        public async Task<IEnumerable<LicenciaMovimientoDto>> ListarMovimientosAsync(int idLicencia)
        {
            using var c = _db.OpenConnection();
            return await c.QueryAsync<LicenciaMovimientoDto>(@"
                SELECT IdMovimiento, IdLicencia, Tipo, IdEmpresaOrigen, IdEmpresaDestino,
                       ValorAnterior, ValorNuevo, Descripcion, Usuario, Fecha
                FROM ECRMP_LicenciasMovimientos
                WHERE IdLicencia = @id
                ORDER BY Fecha DESC", new { id = idLicencia });
        }

        public async Task<int> RenovarAsync(int idLicencia, RenovarLicenciaReq req, string usuario)
        {
            using var c = _db.OpenConnection();
            // The connection is opened explicitly before BeginTransaction, which needs an open
            // connection.
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                var actual = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT FechaVencimiento, Producto FROM ECRMP_Licencias WHERE IdLicencia = @id", new { id = idLicencia }, tx);
                // Fails inside the try, so the empty transaction is rolled back before the
                // exception propagates.
                if (actual == null) throw new ArgumentException("Licencia no encontrada.");

                // Renewal defaults to twelve months when the request leaves MesesExtras null.
                int meses = req.MesesExtras ?? 12;
                DateTime? fvOriginal = (DateTime?)actual.FechaVencimiento;
                DateTime fvActual = fvOriginal ?? DateTime.Today;
                // Extension counts from the later of the current expiry and today. For twelve
                // months, a license expiring three months ahead moves to fifteen months ahead,
                // while an expired license or one with no expiry gets twelve months from today.
                DateTime baseFecha = fvActual > DateTime.Today
                    ? fvActual : DateTime.Today;
                DateTime nuevaVent = baseFecha.AddMonths(meses);

                // When there was no expiry, the logged previous value is today's date, not an
                // empty value.
                string anterior = fvActual.ToString("dd/MM/yyyy");
                // Renewal also forces the status to VIGENTE, counts the renewal from zero when the
                // counter is null, and clears LastAlertSent.
                await c.ExecuteAsync(@"
                    UPDATE ECRMP_Licencias SET
                        FechaVencimiento = @v,
                        Estatus = 'VIGENTE',
                        Renovaciones = ISNULL(Renovaciones, 0) + 1,
                        ValorRenovacionEstimado = @costo,
                        LastAlertSent = NULL
                    WHERE IdLicencia = @id",
                    new { id = idLicencia, v = nuevaVent, costo = req.CostoRenovacion }, tx);

                // The description shows the cost as zero when none was given and appends the notes
                // when present.
                int movId = await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_LicenciasMovimientos (IdLicencia, Tipo, ValorAnterior, ValorNuevo, Descripcion, Usuario)
                    OUTPUT INSERTED.IdMovimiento
                    VALUES (@id, 'RENOVACION', @va, @vn, @d, @u)",
                    new { id = idLicencia, va = anterior, vn = nuevaVent.ToString("dd/MM/yyyy"),
                          d = $"Renovada {meses} meses. Costo: {req.CostoRenovacion.GetValueOrDefault():N2}. {req.Notas ?? ""}",
                          u = usuario }, tx);
                tx.Commit();
                return movId;
            }
            catch { tx.Rollback(); throw; }
        }

        public async Task<IEnumerable<LicenciaProductoCatalogoDto>> ListarCatalogoAsync(bool soloActivos)
        {
            using var c = _db.OpenConnection();
            return await c.QueryAsync<LicenciaProductoCatalogoDto>(@"
                SELECT IdProducto, Codigo, Nombre, Fabricante, Categoria, TipoLicenciaDefault,
                       VigenciaMeses, EsSuscripcionDefault, UsuariosDefault, CostoMensualDefault,
                       CicloDefault, Color, Activo
                FROM ECRMP_LicenciasCatalogo
                WHERE (@solo = 0 OR Activo = 1)
                ORDER BY Orden, Nombre", new { solo = soloActivos ? 1 : 0 });
        }

        public async Task<int> TransferirClienteAsync(int idLicencia, TransferirLicenciaReq req, string usuario)
        {
            // Rejects a missing or non-positive destination before any connection is opened.
            if (req.IdEmpresaDestino <= 0)
                throw new ArgumentException("Empresa destino requerida.");

            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                var licencia = await c.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT IdEmpresa FROM ECRMP_Licencias WHERE IdLicencia = @id",
                    new { id = idLicencia }, tx);
                if (licencia == null) throw new ArgumentException("Licencia no encontrada.");

                // A license with no company has a null origin. Comparing null with the destination
                // id is false, so such a license can always be transferred.
                int? idOrigen = (int?)licencia.IdEmpresa;
                if (idOrigen == req.IdEmpresaDestino)
                    throw new InvalidOperationException("La empresa destino debe ser distinta de la actual.");

                var destino = await c.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT RazonSocial FROM ECRMP_Empresas WHERE IdEmpresa = @id",
                    new { id = req.IdEmpresaDestino }, tx);
                // The destination name read here is reused as the logged new value and in the
                // description.
                if (destino == null) throw new ArgumentException("Empresa destino no existe.");

                // The origin name is looked up only when there is an origin company. No query runs
                // when the license has none.
                string? origenNombre = idOrigen.HasValue
                    ? await c.ExecuteScalarAsync<string>(
                        "SELECT RazonSocial FROM ECRMP_Empresas WHERE IdEmpresa = @id",
                        new { id = idOrigen.Value }, tx)
                    : null;

                await c.ExecuteAsync(
                    "UPDATE ECRMP_Licencias SET IdEmpresa = @nuevo WHERE IdLicencia = @id",
                    new { id = idLicencia, nuevo = req.IdEmpresaDestino }, tx);

                // The previous value is the origin name, else the origin id as text when that
                // company row is missing, else a dash when the license had no company.
                int movId = await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_LicenciasMovimientos
                        (IdLicencia, Tipo, IdEmpresaOrigen, IdEmpresaDestino, ValorAnterior, ValorNuevo, Descripcion, Usuario)
                    OUTPUT INSERTED.IdMovimiento
                    VALUES (@id, 'TRANSFERENCIA', @origen, @destino, @va, @vn, @d, @u)",
                    new {
                        id = idLicencia, origen = idOrigen, destino = req.IdEmpresaDestino,
                        va = origenNombre ?? (idOrigen?.ToString() ?? "—"),
                        vn = (string?)destino.RazonSocial,
                        d = "Transferida a " + (string?)destino.RazonSocial + "." + (string.IsNullOrWhiteSpace(req.Motivo) ? "" : " Motivo: " + req.Motivo),
                        u = usuario
                    }, tx);
                tx.Commit();
                return movId;
            }
            catch { tx.Rollback(); throw; }
        }

        public async Task CambiarEstatusAsync(int idLicencia, string nuevoEstatus, string? motivo, string usuario)
        {
            // Accepted statuses. Both VIGENTE and ACTIVA count as current in the income
            // projection.
            var validos = new[] { "VIGENTE", "ACTIVA", "SUSPENDIDA", "VENCIDA", "CANCELADA" };
            // Normalizes the input, so " suspendida " becomes SUSPENDIDA, and a null input becomes
            // an empty string that fails the check.
            string nuevo = (nuevoEstatus ?? "").Trim().ToUpperInvariant();
            if (Array.IndexOf(validos, nuevo) < 0)
                throw new ArgumentException("Estatus inválido. Permitidos: " + string.Join(", ", validos));

            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                var prev = await c.QueryFirstOrDefaultAsync<string>(
                    "SELECT Estatus FROM ECRMP_Licencias WHERE IdLicencia = @id",
                    new { id = idLicencia }, tx);
                if (prev == null) throw new ArgumentException("Licencia no encontrada.");
                // The stored status is compared case-insensitively with the normalized value.
                if (string.Equals(prev, nuevo, StringComparison.OrdinalIgnoreCase))
                {
                    // Requesting the current status changes nothing and writes no movement.
                    tx.Commit(); // idempotente
                    return;
                }
                await c.ExecuteAsync(
                    "UPDATE ECRMP_Licencias SET Estatus = @e WHERE IdLicencia = @id",
                    new { id = idLicencia, e = nuevo }, tx);
                // Unlike renewal and transfer, this insert does not read back the movement id,
                // because the method returns nothing.
                await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_LicenciasMovimientos (IdLicencia, Tipo, ValorAnterior, ValorNuevo, Descripcion, Usuario)
                    VALUES (@id, 'CAMBIO_ESTATUS', @va, @vn, @d, @u)",
                    new { id = idLicencia, va = prev, vn = nuevo,
                          d = $"{prev} → {nuevo}" + (string.IsNullOrWhiteSpace(motivo) ? "" : ". " + motivo),
                          u = usuario }, tx);
                tx.Commit();
            }
            catch { tx.Rollback(); throw; }
        }

        public async Task<IngresosLicenciasDto> IngresosProyectadosAsync()
        {
            using var c = _db.OpenConnection();
            // Only VIGENTE or ACTIVA licenses are counted. COUNT(*) includes licenses without a
            // catalog match, while their null cost adds nothing to the sum. For example, costs of
            // 100 and 50 give a monthly income of 150 and a yearly income of 1800.
            var dto = await c.QueryFirstOrDefaultAsync<IngresosLicenciasDto>(@"
                SELECT
                    ISNULL(SUM(cat.CostoMensualDefault), 0) AS IngresoMensual,
                    ISNULL(SUM(cat.CostoMensualDefault), 0) * 12 AS IngresoAnual,
                    COUNT(*) AS LicenciasVigentes,
                    SUM(CASE WHEN ISNULL(cat.EsSuscripcionDefault, 0) = 1 THEN 1 ELSE 0 END) AS LicenciasSaaS
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_LicenciasCatalogo cat ON cat.IdProducto = l.IdProductoCatalogo
                WHERE l.Estatus IN ('VIGENTE', 'ACTIVA')");
            // Falls back to a default DTO if no row is mapped.
            return dto ?? new IngresosLicenciasDto();
        }

        /// <summary>
        /// Returns the full path of the saved file.
        /// </summary>
        public async Task<string> SubirCertificadoAsync(int idLicencia, Stream contenido, string nombreArchivo, string usuario)
        {
            if (!Directory.Exists(CarpetaCertificados))
                Directory.CreateDirectory(CarpetaCertificados);

            // Only the extension of the client's file name is kept. An empty extension yields a
            // name with no extension.
            string ext = Path.GetExtension(nombreArchivo);
            // For license 42, this builds a name like licencia-42- followed by the UTC time to the
            // second and the original extension.
            string safe = $"licencia-{idLicencia}-{DateTime.UtcNow:yyyyMMddHHmmss}{ext}";
            string ruta = Path.Combine(CarpetaCertificados, safe);

            // The stream is copied from its current position, and the file is closed before the
            // database is updated.
            using (var fs = File.Create(ruta))
                await contenido.CopyToAsync(fs);

            // The database row stores the full path, while the movement stores the generated name
            // and the original client file name.
            using var c = _db.OpenConnection();
            await c.ExecuteAsync(
                "UPDATE ECRMP_Licencias SET RutaCertificado = @r WHERE IdLicencia = @id",
                new { id = idLicencia, r = ruta });
            await c.ExecuteAsync(@"
                INSERT INTO ECRMP_LicenciasMovimientos (IdLicencia, Tipo, ValorNuevo, Descripcion, Usuario)
                VALUES (@id, 'CERTIFICADO', @v, @d, @u)",
                new { id = idLicencia, v = safe, d = "Certificado subido: " + nombreArchivo, u = usuario });

            return ruta;
        }
    }
}
