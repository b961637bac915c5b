/*
 * Serves a counter-receipt's attachments and handles its deletion: downloading an evidence file by
 * its stored path, listing and streaming the files in the receipt's folder, listing receipts for
 * internal users, and deleting evidence rows by folio or cancelling a whole receipt. Access is
 * decided per receipt through UsuarioPuedeAccederCR, while the listing uses EsInterno instead.
 * Folder paths come from ContraReciboPaths, using the current company from _companyContext and the
 * PermitirEvidenciaLegada setting. Each action opens its own SqlConnection, and Borrar runs its
 * validations before starting a transaction for the writes.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Infrastructure;
using System.Security.Claims;
using System.Security;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize]
    [RequiresModule("MOD_CONTRARECIBOS", "MOD_FINANCIERO")]
    public partial class ContraReciboController : Controller
    {
        [HttpGet("/api/ContraRecibo/DescargarEvidencia")]
        public async Task<IActionResult> DescargarEvidencia(string ruta)
        {
            if (string.IsNullOrWhiteSpace(ruta))
                return NotFound("SE001");

            // SEGURIDAD: Normalizar ruta para prevenir path traversal
            string rutaCompleta;
            // GetFullPath collapses ".." segments and resolves relative paths against the process
            // working directory, and a malformed path throws, which becomes a 400 with SE002.
            try { rutaCompleta = System.IO.Path.GetFullPath(ruta); }
            catch { return BadRequest("SE002"); }

            // SEGURIDAD: Verificar que la ruta normalizada este dentro del directorio permitido
            var baseDir = System.IO.Path.GetFullPath(_rutaDocumentosXml)
                .TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            if (!rutaCompleta.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
            {
                _logger.LogWarning(
                    "[SEGURIDAD] Intento de path traversal en DescargarEvidencia por {User}: {Ruta}",
                    User?.Identity?.Name ?? "anonimo", ruta);
                return Forbid();
            }

            // SEGURIDAD: Verificar que el archivo pertenece a una CR que el usuario puede ver
            using var con = new SqlConnection(_connectionString);
            // The lookup uses ruta exactly as received, not rutaCompleta, so the request must
            // match the stored Ruta text character for character.
            var crIdResult = await con.ExecuteScalarAsync<int?>(
                @"SELECT TOP 1 cre.ContraReciboId
                  FROM CuentasPorPagar_Evidencias cre
                  WHERE cre.Ruta = @Ruta",
                new { Ruta = ruta });
            // Both a missing row (null) and a receipt id of 0 count as having no owning receipt.
            if (crIdResult == null || crIdResult == 0)
            {
                _logger.LogWarning(
                    "[SEGURIDAD] Intento de descarga de archivo sin CR asociada por {User}: {Ruta}",
                    User?.Identity?.Name ?? "anonimo", ruta);
                return Forbid();
            }
            // This permission check runs only after the path has passed the folder check and has
            // been found in the evidence table, so all three checks must pass.
            if (!await UsuarioPuedeAccederCR(crIdResult.Value))
            {
                _logger.LogWarning(
                    "[SEGURIDAD] Intento de descarga de archivo de CR {CrId} por {User}: {Ruta}",
                    crIdResult, User?.Identity?.Name ?? "anonimo", ruta);
                return Forbid();
            }

            // Verificar que el archivo existe antes de servirlo
            if (!System.IO.File.Exists(rutaCompleta))
                return NotFound("SE001");

            // The whole file is read into memory and always labelled application/pdf, whatever its
            // extension.
            var bytes = System.IO.File.ReadAllBytes(rutaCompleta);
            return File(bytes, "application/pdf", System.IO.Path.GetFileName(rutaCompleta));
        }

        /// <summary>
        /// Lista los archivos en disco de la carpeta de la CR.
        /// </summary>
        [HttpGet("/api/ContraRecibo/ListarAnexosDisco")]
        public async Task<IActionResult> ListarAnexosDisco(int id)
        {
            // Permission on the receipt is checked before the disk is touched at all.
            if (!await UsuarioPuedeAccederCR(id))
                return Forbid();

            try
            {
                var crFolder = ContraReciboPaths.GetContraReciboFolder(_companyContext.EmpresaActual, id, PermitirEvidenciaLegada());
                // A receipt with no folder yet returns an empty list rather than 404.
                if (!Directory.Exists(crFolder))
                    return Ok(new List<object>());

                // Each entry gives the file name, its size in bytes and its creation time
                // formatted as dd/MM/yyyy HH:mm, and any I/O error here ends in the catch as 500
                // with SE004.
                var archivos = ContraReciboPaths.GetEvidenciaFilesRecursive(crFolder)
                    .Select(f => new
                    {
                        Nombre = Path.GetFileName(f),
                        Bytes = new FileInfo(f).Length,
                        Fecha = new FileInfo(f).CreationTime.ToString("dd/MM/yyyy HH:mm")
                    });

                return Ok(archivos);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error listando anexos de CR {CrId}", id);
                return StatusCode(500, new { error = "SE004" });
            }
        }

        /// <summary>
        /// Descarga (o muestra inline) un archivo de evidencia de una CR.
        /// </summary>
        [HttpGet("/api/ContraRecibo/DescargarAnexo")]
        public async Task<IActionResult> DescargarAnexo(int id, string nombre, bool inline = false)
        {
            if (!await UsuarioPuedeAccederCR(id))
                return Forbid();

            try
            {
                // SEGURIDAD: Sanitizar nombre de archivo para prevenir path traversal
                // Usar solo el nombre del archivo, eliminar cualquier componente de ruta
                nombre = Path.GetFileName(nombre);

                var path = ContraReciboPaths.ResolveExistingEvidenciaPath(_companyContext.EmpresaActual, id, nombre, PermitirEvidenciaLegada());
                // An unresolved name gives 404 with SE005 and opens no stream.
                if (string.IsNullOrEmpty(path))
                    return NotFound(new { error = "SE005" });

                // The extension is lowercased so ".PDF" maps like ".pdf", and any extension not
                // listed falls back to application/octet-stream.
                var ext = Path.GetExtension(nombre).ToLower();
                var mimeType = "application/octet-stream";
                if (ext == ".pdf")
                    mimeType = "application/pdf";
                else if (ext == ".jpg" || ext == ".jpeg")
                    mimeType = "image/jpeg";
                else if (ext == ".png")
                    mimeType = "image/png";
                else if (ext == ".xml")
                    mimeType = "application/xml";
                else if (ext == ".txt")
                    mimeType = "text/plain";

                // FileShare.Read lets other readers open the file at the same time, and the
                // returned FileResult disposes the stream once the response is written.
                var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);

                // For inline display the Content-Disposition header is set by hand, and no
                // download name is passed to File, so the header stays inline. Range processing
                // lets viewers request parts of the file.
                if (inline)
                {
                    // Para visualizar en el navegador (iframe/img)
                    Response.Headers["Content-Disposition"] = $"inline; filename=\"{Uri.EscapeDataString(Path.GetFileName(nombre))}\"";
                    return File(stream, mimeType, enableRangeProcessing: true);
                }

                // Passing nombre as the download name makes the framework send an attachment
                // disposition.
                return File(stream, mimeType, nombre);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error descargando anexo {Nombre} de CR {CrId}", nombre, id);
                return StatusCode(500, new { error = "SE006" });
            }
        }

        [HttpGet("/api/ContraRecibos")]
        public async Task<IActionResult> Listar(bool mostrarTodos = false)
        {
            // Only internal users may list, and portal users get 403.
            if (!EsInterno())
                return Forbid();

            try
            {
                using var con = new SqlConnection(_connectionString);
                var datos = await ObtenerContraRecibosPorUsuarioAsync(con, mostrarTodos);
                // Rows are cast to dictionaries so they serialize with column names as keys.
                return Ok(datos.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error listando contrarecibos");
                return StatusCode(500, new { error = "Error al listar contrarecibos" });
            }
        }

        [HttpPost("/api/ContraRecibo/BorrarPorFolio")]
        public async Task<IActionResult> BorrarPorFolio(string folio)
        {
            using var con = new SqlConnection(_connectionString);
            // Every distinct receipt linked to the folio is checked, rows with a null receipt id
            // are skipped, and one denied receipt stops the whole deletion before anything is
            // written.
            var crIds = await con.QueryAsync<int?>(
                "SELECT DISTINCT ContraReciboId FROM CuentasPorPagar_Evidencias WHERE Folio = @folio",
                new { folio });
            foreach (var crId in crIds)
            {
                if (crId.HasValue && !await UsuarioPuedeAccederCR(crId.Value))
                    return Forbid();
            }
            // The file path is read before the DELETE because the rows are gone afterwards, and
            // only this one path is kept.
            var ruta = await con.ExecuteScalarAsync<string>(
                "SELECT TOP 1 Ruta FROM CuentasPorPagar_Evidencias WHERE Folio = @folio",
                new { folio });
            var filas = await con.ExecuteAsync(
                "DELETE FROM CuentasPorPagar_Evidencias WHERE Folio = @folio",
                new { folio });

            // 404 only when the folio matched no rows.
            if (filas == 0)
                return NotFound();

            if (!string.IsNullOrWhiteSpace(ruta) && System.IO.File.Exists(ruta))
            {
                // Errors deleting the file are ignored because the rows have already been removed.
                try { System.IO.File.Delete(ruta); }
                catch { }
            }

            return Ok();
        }

        [HttpPost("/api/ContraRecibo/Borrar")]
        public async Task<IActionResult> Borrar([FromBody] int id)
        {
            try
            {
                // Permission is checked before any connection is opened.
                if (!await UsuarioPuedeAccederCR(id))
                    return Forbid();

                using var con = new SqlConnection(_connectionString);
                await con.OpenAsync();

                // Validar estatus
                var historial = await ConsultarHistorialAntiguoAsync(con, id);
                // Any count from the legacy history blocks deletion, because the receipt is
                // treated as already paid.
                if (historial > 0)
                {
                    return BadRequest(new { success = false, message = "No se puede borrar un contra recibo que ya ha sido pagado" });
                }

                // The checks below and the status update share this transaction, so a failure in
                // either leaves no partial change.
                using var tran = con.BeginTransaction();
                try
                {
                    // Verificar si tiene partidas
                    var tienePartidas = await con.ExecuteScalarAsync<int>(
                        "SELECT COUNT(*) FROM CuentasPorPagar_Del WHERE ContraReciboId = @id", 
                        new { id }, tran);
                    
                    if (tienePartidas > 0)
                    {
                        // Returning here leaves the transaction uncommitted, and disposing it
                        // rolls it back, although nothing has been written yet at this point.
                        return BadRequest(new { success = false, message = "No se puede borrar un contra recibo que tiene partidas asociadas" });
                    }

                    // Verificar si es antiguo y tiene pagos realizados
                    var esAntiguo = await con.ExecuteScalarAsync<int>(@"
                        SELECT EsAntiguo FROM CuentasPorPagar_Enc WHERE ContraReciboId = @id", 
                        new { id }, tran);

                    if (esAntiguo == 1)
                    {
                        // Obtener la última fecha de pago de las partidas
                        var ultimaFechaPago = await con.ExecuteScalarAsync<DateTime?>(@"
                            SELECT MAX(RangoPago) FROM CuentasPorPagar_Del WHERE ContraReciboId = @id", 
                            new { id }, tran);

                        if (ultimaFechaPago.HasValue)
                        {
                            // Obtener el último movimiento próximo relacionado
                            var ultimoProximoMovId = await con.ExecuteScalarAsync<long?>(@"
                                SELECT MAX(CAST(MovimientoNuevoProximoId AS BIGINT)) FROM CuentasPorPagar_Del WHERE ContraReciboId = @id", 
                                new { id }, tran);

                            await LimpiarMarcasCRAsync(con, tran, id, ultimaFechaPago.Value, ultimoProximoMovId ?? 0);
                        }
                    }

                    // Borrado lógico: Marcar como cancelado (Status = 99)
                    await con.ExecuteAsync("UPDATE CuentasPorPagar_MovProg SET Status=99 WHERE ContraReciboId=@id", new { id }, tran);
                    
                    // NO LIMPIAMOS los campos CR* en la encabezado para que la funcionalidad de
                    // "re-abrir" o verificar el historial funcione correctamente.

                    tran.Commit();

                    // Success is reported only after the commit.
                    return Ok();
                }
                catch (Exception ex)
                {
                    // Rolling back undoes the Status = 99 update and any marks cleared within this
                    // transaction.
                    tran.Rollback();
                    _logger.LogError(ex, "Error al borrar movimiento {id} en transacción, cambios revertidos", id);
                    return StatusCode(500, new { success = false, message = "Error al borrar el movimiento" });
                }
            }
            catch (Exception ex)
            {
                // This outer catch covers failures before the transaction starts, such as opening
                // the connection or the history query, and its body uses an error key instead of
                // the success and message keys used by the inner catch.
                _logger.LogError(ex, "Error generico borrando movimiento {id}", id);
                return StatusCode(500, new { error = "Error al borrar el movimiento" });
            }
        }
    }
}
