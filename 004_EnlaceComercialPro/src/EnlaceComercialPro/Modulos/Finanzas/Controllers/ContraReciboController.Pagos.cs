/*
 * Registers, uploads, shows, deletes and confirms payments against contra-recibos (CRs), and holds
 * the access, path and image-size helpers those endpoints share. ConfirmarPagoParcial inserts a
 * payment row and, in the same SQL batch, recomputes the CR's paid total, balance and status.
 * SubirComprobantePago stores an uploaded receipt. It either trusts a manual client, amount and
 * date or runs hash, OCR and extractor checks, and then matches the amount against pending CRs.
 * VerComprobantePago and EliminarPago find the physical file from the stored RutaComprobante and
 * only touch candidates under _rutaDocumentosXml. That base folder is the shared state behind
 * CarpetaDePagos, RutaDentroDeDocumentos and BorrarPdfHuerfano.
 */
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.VisualBasic;
using MimeKit;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        // =========================================================
        // ENDPOINT: Confirmar pago parcial
        // =========================================================
        [HttpPost("/api/EnlaceComercialPro/confirmar-pago-parcial")]
        [ValidateAntiForgeryToken]
        [Idempotency]
        [EnableRateLimiting("UploadPolicy")]
        public async Task<IActionResult> ConfirmarPagoParcial([FromBody] PagoParcialRequest req)
        {
            // Every exception below, from SQL, audit or the interest helpers, ends in the catch at
            // the bottom, which answers 200 with exito false and the exception text. Callers must
            // read exito, not the status code.
            try
            {
                // Proteger contra crash cuando req es null
                // (body vacío / JSON inválido → ASP.NET seteaba req=null → NullReference
                // en req.IdContraRecibo. Devolvemos 400 limpio).
                if (req == null)
                    return BadRequest(new { error = "La solicitud es inválida." });

                // Rechazar MontoAplicar nulo o <= 0
                if (req.MontoAplicar <= 0)
                    return BadRequest(new { exito = false, mensaje = "El monto a aplicar debe ser mayor a 0." });

                // A null, empty or whitespace-only reference stops the request before the access
                // check and before any connection is opened.
                if (string.IsNullOrWhiteSpace(req.ReferenciaPago))
                    return BadRequest(new { exito = false, mensaje = "La referencia de pago es obligatoria (máx. 35 caracteres)." });

                // Runs before the connection is opened, so a refused caller costs no SAE query.
                // Internal roles pass without checking that the CR exists.
                if (await UsuarioPuedeAccederCR(req.IdContraRecibo) is false)
                    return Forbid();

                // The await using declaration keeps this connection open until the method returns.
                // Every later command reuses it, so each reader must be closed before the next
                // command runs.
                await using var conn = new SqlConnection(SD.GetCnnSAE());
                await conn.OpenAsync();

                // ============================================================
                // CORRECCIÓN MEDIA: Guard de CR cerrada → solo SuperAdmin puede agregar pagos
                // ============================================================
                var sqlEstatusCR = @"SELECT ISNULL(Status, '') FROM dbo.ContraRecibos WITH (NOLOCK)
                                     WHERE IdContraRecibo = @id";
                // A missing CR gives a null scalar, which becomes "" below and is not treated as
                // closed.
                await using var cmdEstatus = new SqlCommand(sqlEstatusCR, conn);
                cmdEstatus.Parameters.AddWithValue("@id", req.IdContraRecibo);
                // Trimmed and upper-cased, so a stored "Cerrado " or "CERRADO" both match the
                // check that follows.
                var statusActual = (await cmdEstatus.ExecuteScalarAsync())?.ToString()?.Trim().ToUpper() ?? "";

                // A closed CR still accepts payments, but only from SuperAdmin. Other roles get
                // 401 rather than the Forbid used for the access check.
                if (statusActual == "CERRADO")
                {
                    // Only the SuperAdmin role is tested here. Administrador, Director and the
                    // other internal roles that passed UsuarioPuedeAccederCR are still refused.
                    if (!User.IsInRole("SuperAdmin"))
                        return Unauthorized(new { error = "La Contra-Recibo está cerrada. Solo un SuperAdmin puede agregar pagos." });

                    // The override is audited before the balance check, so a SuperAdmin attempt
                    // later rejected for exceeding the balance still leaves this entry.
                    await AuditoriaController.RegistrarEvento(_companyContext.EmpresaActual ?? "",
                        "Finanzas", "CR_PagoConCRCerrada",
                        $"SuperAdmin agregó pago sobre CR cerrada folio={req.IdContraRecibo} referencia={req.ReferenciaPago}",
                        null, null, "Alta");
                }

                // CASO 4: rechazar cobrar más que el saldo
                // Necesitamos MontoTotalCobrar y totalPagado reales antes de procesar
                var sqlResumen = @"SELECT
                                       ISNULL(cr.MontoTotalCobrar, 0)           AS MontoTotalCobrar,
                                       ISNULL(SUM(p.MontoAplicado), 0)          AS TotalPagado
                                   FROM dbo.ContraRecibos cr WITH (NOLOCK)
                                   LEFT JOIN dbo.PagosContraRecibo p WITH (NOLOCK) ON p.IdContraRecibo = cr.IdContraRecibo
                                   WHERE cr.IdContraRecibo = @idCR
                                   GROUP BY cr.MontoTotalCobrar";
                // The LEFT JOIN with GROUP BY yields one row per existing CR, with TotalPagado 0
                // when it has no payments. A missing CR yields no row, and the balance check is
                // skipped.
                await using var cmdResumen = new SqlCommand(sqlResumen, conn);
                cmdResumen.Parameters.AddWithValue("@idCR", req.IdContraRecibo);
                using (var rdrR = await cmdResumen.ExecuteReaderAsync())
                {
                    if (await rdrR.ReadAsync())
                    {
                        // MontoTotalCobrar is wrapped in ISNULL in the query, so a NULL total
                        // reads as 0 and any positive amount then exceeds the balance.
                        var montoCobrar = Convert.ToDecimal(rdrR["MontoTotalCobrar"]);
                        var totalPagado = Convert.ToDecimal(rdrR["TotalPagado"]);
                        // Worked case: MontoTotalCobrar 1,000.00 and 600.00 already applied leave
                        // a balance of 400.00.
                        var saldoActual = montoCobrar - totalPagado;

                        // A cent of tolerance: with a balance of 400.00, applying 400.01 passes
                        // and 400.02 is refused.
                        if (req.MontoAplicar > saldoActual + 0.01m)
                        {
                            // Registrar intento de exceso en auditoría
                            string intentoJson = System.Text.Json.JsonSerializer.Serialize(new
                            {
                                montoIntentado = req.MontoAplicar,
                                saldoReal      = saldoActual,
                                referencia     = req.ReferenciaPago,
                                folioPago      = req.NuevoFolioPago ?? ""
                            });
                            // The rejected attempt is audited with the tried amount, real balance,
                            // reference and folio as JSON.
                            await AuditoriaController.RegistrarEvento(_companyContext.EmpresaActual ?? "",
                                "Finanzas", "CR_PagoSinSaldo",
                                "Intento de exceso rechazado",
                                null, intentoJson, "Alta");
                            // The rejection is a 200 carrying only an error field, with no exito
                            // flag, unlike the other rejections in this method.
                            return Ok(new
                            {
                                error = $"El pago (${req.MontoAplicar:N2}) excede el saldo restante de la Contra Recibo (${saldoActual:N2})."
                            });
                        }
                    }
                }

                // The report date falls back to the server's current time when the request sends
                // none.
                var fechaCorte = req.FechaReporte ?? DateTime.Now;

                // One batch does both the insert and the CR recalculation. FechaPago comes from
                // GETDATE on the server, not from the request. FolioMD and FolioCG start at 0 and
                // EnBD at 1. The OUTPUT row is the first result set. The UPDATE recomputes the
                // paid sum three times: for MontoPagado, for MontoAPagar rounded to two decimals,
                // and for the status. Status is CERRADO when the remaining balance is 0.01 or
                // less.
                string sql = @"
                    DECLARE @FechaPago DATETIME = GETDATE();
                    INSERT INTO dbo.PagosContraRecibo
                        (IdContraRecibo,IdDocumento,FolioPago,FolioMD,FolioCG,
                         FechaPago,FechaReporte,EnBD,
                         MontoPago,MontoAplicado,ReferenciaPago,
                         RutaComprobante,NumeroPagoParcial,MontoPagadoOriginal,
                         CreadoPor,FechaCreacion)
                    OUTPUT INSERTED.IdPagoContraRecibo, INSERTED.FolioPago, 
                           INSERTED.FolioMD, INSERTED.FolioCG,
                           CONVERT(VARCHAR(8),INSERTED.FechaPago,108) AS HoraPago
                    VALUES(@idcr,@iddoc,@fp,0,0,
                           @FechaPago,@fr,1,
                           @m,@ma,@ref,
                           @ruta, @nroParcial, @montoOrig,
                           @user,GETDATE());

                    -- Guardar fecha definitiva 100% SQL
                    DECLARE @GuardadaCorrectamente DATETIME = (SELECT FechaPago FROM PagosContraRecibo WHERE IdContraRecibo = @idcr AND FolioPago = @fp);

                    -- MontoPagado = acumulado, MontoAPagar = saldo real con 2 decimales
                    UPDATE dbo.ContraRecibos
                    SET MontoPagado = (
                            SELECT ISNULL(SUM(MontoAplicado), 0)
                            FROM dbo.PagosContraRecibo
                            WHERE IdContraRecibo = @idcr
                        ),
                        MontoAPagar = CAST(
                            MontoTotalCobrar - (
                                SELECT ISNULL(SUM(MontoAplicado), 0)
                                FROM dbo.PagosContraRecibo
                                WHERE IdContraRecibo = @idcr
                            ) AS DECIMAL(18,2)
                        ),
                        Status = CASE
                            WHEN MontoTotalCobrar - (
                                SELECT ISNULL(SUM(MontoAplicado), 0)
                                FROM dbo.PagosContraRecibo WHERE IdContraRecibo = @idcr
                            ) <= 0.01
                            THEN 'CERRADO' ELSE 'En Revisión' END
                    WHERE IdContraRecibo = @idcr;";

                // Parameter names must match the placeholders in the batch above. Null references
                // become DBNull so the insert stores SQL NULL.
                await using var cmd = new SqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("@idcr", req.IdContraRecibo);
                cmd.Parameters.AddWithValue("@iddoc", (object)req.IdDocumento ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@fp", (object)req.NuevoFolioPago ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@m", req.MontoPago);
                cmd.Parameters.AddWithValue("@ma", req.MontoAplicar);
                // ReferenciaPago is already non-blank at this point, so the stored reference is
                // the one sent.
                cmd.Parameters.AddWithValue("@ref", req.ReferenciaPago ?? "Pendiente");
                // fechaCorte holds either the sent report date or the server time taken above.
                cmd.Parameters.AddWithValue("@fr", fechaCorte);
                cmd.Parameters.AddWithValue("@ruta", (object)req.RutaComprobante ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@nroParcial", req.NumeroPagoParcial);
                // A non-positive original amount is stored as NULL instead of 0.
                cmd.Parameters.AddWithValue("@montoOrig", req.MontoPagadoOriginal > 0 ? req.MontoPagadoOriginal : DBNull.Value);
                // CreadoPor is always written as an empty string; the batch sets FechaCreacion
                // from GETDATE.
                cmd.Parameters.AddWithValue("@user", ""); // CreadoPor ya no se usa para fecha

                // Reads the OUTPUT row first. The UPDATE later in the batch finishes as the reader
                // is closed, which is why the status query below runs only after CloseAsync.
                var rdr = await cmd.ExecuteReaderAsync();
                string nuevoFolioGenerado = "";
                string horaPagoGenerada   = "";
                long   idPagoInsertado    = 0;
                string folioMDGenerado    = "";
                string folioCGGenerado    = "";
                // If the insert produced no row, the id stays 0 and the folios and hour stay
                // empty, and the response still reports exito true.
                if (await rdr.ReadAsync())
                {
                    // Column order follows the OUTPUT clause: id, FolioPago, FolioMD, FolioCG and
                    // then the hour text.
                    idPagoInsertado    = rdr.GetInt64(0);
                    nuevoFolioGenerado = rdr.GetString(1);
                    // NULL MD and CG folios are reported as "0" to match what the insert writes.
                    folioMDGenerado    = rdr.IsDBNull(2) ? "0" : rdr.GetString(2);
                    folioCGGenerado    = rdr.IsDBNull(3) ? "0" : rdr.GetString(3);
                    // Style 108 in the CONVERT gives hh:mi:ss. The server clock is used only if
                    // that column comes back NULL.
                    horaPagoGenerada   = rdr.IsDBNull(4) ? DateTime.Now.ToString("HH:mm:ss") : rdr.GetString(4);
                }
                // Closing the reader completes the batch and frees the connection for the audit
                // and status queries that reuse it.
                await rdr.CloseAsync();

                // Audit: PagoAlta
                await AuditoriaController.RegistrarEvento(
                    _companyContext.EmpresaActual ?? "",
                    "Finanzas", "CR_PagoAlta",
                    $"Alta de complemento pago CR folio={req.IdContraRecibo} monto={req.MontoAplicar:F2} referencia={req.ReferenciaPago}",
                    null, null, "Alta");

                // Borrar comprobante si fue rechazado
                if (idPagoInsertado == 0 && !string.IsNullOrWhiteSpace(req.RutaComprobante))
                    BorrarPdfHuerfano(req.RutaComprobante);

                // ── CASO 5 ─ DESMARCAR Intereses automáticamente cuando se cierra el CR ──
                var sqlCerrado = @"SELECT Status FROM dbo.ContraRecibos WITH (NOLOCK) WHERE IdContraRecibo = @id";
                // Reads the status the batch just wrote, so a payment that cleared the balance
                // shows CERRADO here.
                await using var cmdStatus = new SqlCommand(sqlCerrado, conn);
                cmdStatus.Parameters.AddWithValue("@id", req.IdContraRecibo);
                var statusObj = await cmdStatus.ExecuteScalarAsync();
                // Normalised the same way as the first status read, so the CERRADO comparison is
                // case- and space-insensitive.
                var statusCR  = statusObj?.ToString()?.Trim().ToUpper() ?? "";

                // Interest handling runs only when this payment closed the CR, or when it was
                // already closed and a SuperAdmin added to it.
                if (statusCR == "CERRADO")
                {
                    // |= keeps the flag true once any call reports success; later false results do
                    // not reset it.
                    bool seDesmarcaronIntereses = false;
                    // Each module whose lower-cased name contains "interes" causes one
                    // DesmarcarIntereses call for the whole CR id. Two matching modules mean two
                    // calls with the same argument.
                    foreach (var idIntereses in req.Modulos.Where(x => x.ToLower().Contains("interes")))
                        seDesmarcaronIntereses |= await DesmarcarIntereses(req.IdContraRecibo.ToString());

                    // Si se desmarcaron correctamente, agregar "Interses en Blanco" al chequeo
                    if (seDesmarcaronIntereses)
                    {
                        // The name is matched exactly, spelling included, and Contains keeps it
                        // from being added twice.
                        string nombreModulo = "Interses en Blanco"; // debe coincidir EXACTAMENTE con el JS
                        // List.Contains is case-sensitive, so a differently cased entry already in
                        // Modulos does not stop the add.
                        if (!req.Modulos.Contains(nombreModulo))
                            req.Modulos.Add(nombreModulo);
                    }
                }

                // ============================================================
                // ✅ Regenerar XMLs automáticamente
                // ============================================================
                var regenerados = await RegenerarXmlsParaContraRecibo(req.IdContraRecibo);

                // Returns the generated folios and hour read from the OUTPUT row, plus the
                // regeneration result for the CR's XMLs.
                return Ok(new
                {
                    exito                  = true,
                    mensaje                = "Pago registrado.",
                    xmlsRegenerados        = regenerados,
                    nuevoFolioPago         = nuevoFolioGenerado,
                    idPagoContraRecibo     = idPagoInsertado,
                    horaPago               = horaPagoGenerada,
                    folioMD                = folioMDGenerado,
                    folioCG                = folioCGGenerado
                });
            }
            catch (Exception ex)
            {
                // Errors also answer 200, with the raw exception message in mensaje.
                return Ok(new { exito = false, mensaje = ex.Message });
            }
        }

        // =========================================================
        // HELPER PRIVADO: Validar si el usuario puede acceder a un CR específico
        // =========================================================
        private async Task<bool> UsuarioPuedeAccederCR(int idContraRecibo)
        {
            // Roles internos del sistema (mismo set que %Index%) → siempre tienen acceso
            var rolesInternos = new[] { "SuperAdmin", "Administrador", "Director", "Gerente", "Ejecutivo" };
            // Any one of these five roles grants access to every CR id without a database lookup,
            // including ids that do not exist.
            if (rolesInternos.Any(r => User.IsInRole(r))) return true;

            // Plan_Rol / Rol_Permiso son tablas del modelo de Models/Security.cs que NO
            // existen en la BD (solo Plan_Planes/Roles/Permisos) → Invalid
            // object name. La consulta faltaba en el try y, al reventar,
            // devolvía false → Forbid para TODO el personal operativo no-portal que
            // iniciara sesión con el login del sistema.
            // El botón Eliminar quedaba ocultado vía _plan.esPortalCliente (PlanHelper).
            try
            {
                // The RFC may come from either claim type; the first claim of either type wins.
                // Without one, the method falls through to false.
                var rfcUsuario = User.Claims.FirstOrDefault(c =>
                    c.Type == "rfcEmpresa" || c.Type == "rfc")?.Value;
                if (!string.IsNullOrWhiteSpace(rfcUsuario))
                {
                    // This lookup uses the portal connection, not the SAE connection used by the
                    // payment endpoints.
                    await using var conn = new SqlConnection(SD.GetCnnPortal());
                    await conn.OpenAsync();
                    // PortalRFC se compara como RTRIM (CHAR(12)+/ varchar) y se castea
                    // VARCHAR — tolerar DBNull/GUID: null → NULL → mismatch → false.
                    var sqlEmpresa = @"SELECT dbo.[Portal_Empresa].[Plan] as Plan FROM dbo.[Portal_Empresa] WITH (NOLOCK) WHERE RTRIM(PortalRFC) = @rfc";
                    // RTRIM on the stored RFC lets a padded CHAR value match the trimmed claim. No
                    // match yields a null scalar.
                    await using var cmdEmpresa = new SqlCommand(sqlEmpresa, conn);
                    cmdEmpresa.Parameters.AddWithValue("@rfc", rfcUsuario);
                    var nombrePlanObj = await cmdEmpresa.ExecuteScalarAsync();
                    // A NULL or missing plan name becomes null here and picks the fixed fallback
                    // name below.
                    var nevoiResultado = nombrePlanObj?.ToString()?.Trim();
                    // Collects the role ids that the company's plan links to permission 34. The
                    // plan name is compared trimmed and lower-cased.
                    var sqlPlan = @"
                        SELECT rp.IdRol
                        FROM dbo.Plan_Rol rp WITH (NOLOCK)
                        INNER JOIN dbo.Rol_Permiso rpm WITH (NOLOCK) ON rp.IdRol = rpm.IdRol
                        INNER JOIN dbo.Roles r WITH (NOLOCK) ON rp.IdRol = r.Id
                        INNER JOIN dbo.Plan_Planes plan WITH (NOLOCK) ON LOWER(TRIM(plan.NombrePlan)) = LOWER(@nombre) AND rp.IdPlan = plan.Id
                        WHERE rpm.IdPermiso = 34";
                    await using var cmdPlan = new SqlCommand(sqlPlan, conn);
                    // Only the stored name is lower-cased on the SQL side; @nombre is compared as
                    // given, so a mixed-case stored plan name needs LOWER on both sides to match.
                    cmdPlan.Parameters.AddWithValue("@nombre", string.IsNullOrEmpty(nevoiResultado) ? "enlace standar" : nevoiResultado);
                    var rolesConPermiso = new List<string>();
                    // Role ids are read as text and then checked with IsInRole, so the user's role
                    // claims must carry those ids for a match.
                    using var rdrPlan = await cmdPlan.ExecuteReaderAsync();
                    while (await rdrPlan.ReadAsync()) rolesConPermiso.Add(rdrPlan["IdRol"].ToString()!);
                    // A permitted role is not enough on its own: the CR must also belong to the
                    // user, as decided by PerteneceContraReciboAsync.
                    if (rolesConPermiso.Any(r => User.IsInRole(r))) return await PerteneceContraReciboAsync(idContraRecibo);
                }
            }
            catch { /* si falla la consulta, niega acceso */ }
            // Reached when there is no RFC claim, no permitted role, or an exception in either
            // query.
            return false;
        }

        // ============================================================
        // C) LECTURA DE DIMENSIONES DE IMAGEN (sin dependencias externas)
        //    Soporta JPEG, PNG, TIFF, WebP.
        // ============================================================
        private static bool TryLeerDimensionesImagen(byte[] d, out int ancho, out int alto)
        {
            // Both outputs start at zero, so every false return leaves them at 0. The catch also
            // resets them if a short buffer throws mid-read.
            ancho = 0; alto = 0;
            // Header checks below only guarantee a minimum length; reads past the end of a
            // truncated file throw and are caught as false.
            try
            {
                // ── PNG: IHDR empieza en byte 8 ──────────────────────────────
                if (d.Length >= 24 && d[0] == 0x89 && d[1] == 0x50 && d[2] == 0x4E && d[3] == 0x47)
                {
                    // Width and height are big-endian 32-bit values at bytes 16–19 and 20–23.
                    // Bytes 00 00 02 80 give 640.
                    long w = ((long)d[16]<<24)|((long)d[17]<<16)|((long)d[18]<<8)|d[19];
                    long h = ((long)d[20]<<24)|((long)d[21]<<16)|((long)d[22]<<8)|d[23];
                    // Clamping to int.MaxValue keeps a huge header value from casting to a
                    // negative int.
                    ancho = (int)long.Min(w, int.MaxValue);
                    alto  = (int)long.Min(h, int.MaxValue);
                    return ancho > 0 && alto > 0;
                }

                // ── JPEG: buscar marcadores SOF0..SOF15 (0xFFC0-0xFFC3, 0xFFC5-0xFFCF) ──
                if (d.Length >= 4 && d[0] == 0xFF && d[1] == 0xD8)
                {
                    // Scanning starts right after the two-byte start marker. The loop needs pos+8
                    // in range because the frame header reads up to there.
                    int pos = 2;
                    while (pos + 9 < d.Length)
                    {
                        // Bytes that are not a marker prefix are skipped one at a time until the
                        // next 0xFF.
                        if (d[pos] != 0xFF) { pos++; continue; }
                        byte marker = d[pos + 1];
                        // Sin payload: EOI(0xD9), SOI(0xD8), RST(0xD0-0xD7), TEM(0x01), fill(0xFF)
                        if (marker == 0xFF) { pos++; continue; }
                        // Standalone markers carry no length field, so only their two bytes are
                        // skipped.
                        if (marker == 0xD8 || marker == 0x01 || (marker >= 0xD0 && marker <= 0xD7)) { pos += 2; continue; }
                        // Stops at end-of-image or start-of-scan, since no frame header can come
                        // after the compressed data starts.
                        if (marker == 0xD9 || marker == 0xDA) break; // EOI / inicio de scan data
                        // The big-endian segment length counts its own two bytes but not the
                        // marker, and a value below 2 ends the scan.
                        int segLen = (d[pos + 2] << 8) | d[pos + 3];
                        if (segLen < 2) break;
                        // SOF0..SOF15 (0xC0..0xCF) excepto C4 (DHT), C8 (JPG ext), CC (DAC)
                        if (marker >= 0xC0 && marker <= 0xCF &&
                            marker != 0xC4 && marker != 0xC8 && marker != 0xCC)
                        {
                            // The frame header puts precision at pos+4, then height at pos+5–6 and
                            // width at pos+7–8, both big-endian.
                            alto  = (d[pos + 5] << 8) | d[pos + 6];
                            ancho = (d[pos + 7] << 8) | d[pos + 8];
                            return ancho > 0 && alto > 0;
                        }
                        // Skips the marker plus the segment. A segment at 20 with length 17 puts
                        // the next marker at 39.
                        pos += 2 + segLen;
                    }
                    return false;
                }

                // ── WebP ─────────────────────────────────────────────────────
                if (d.Length >= 16 && d[0] == 0x52 && d[1] == 0x49 && d[2] == 0x46 && d[3] == 0x46 &&
                    d[8]  == 0x57 && d[9]  == 0x45 && d[10] == 0x42 && d[11] == 0x50)
                {
                    // The first chunk's four-character tag sits at bytes 12–15 and selects one of
                    // the three layouts below.
                    string chunk = Encoding.ASCII.GetString(d, 12, 4);
                    if (chunk == "VP8 ")
                    {
                        // The lossy layout stores 14-bit little-endian sizes at bytes 26–29. The
                        // mask 0x3FFF drops the two scale bits above them.
                        ancho = (d[26] | (d[27] << 8)) & 0x3FFF;
                        alto  = (d[28] | (d[29] << 8)) & 0x3FFF;
                        return ancho > 0 && alto > 0;
                    }
                    if (chunk == "VP8L")
                    {
                        // The lossless layout packs width-1 and height-1 as consecutive 14-bit
                        // fields starting at byte 21.
                        uint b0=d[21], b1=d[22], b2=d[23], b3=d[24];
                        // Worked case: b0 = 0xFF and b1 = 0x03 give 0x3FF = 1023, so the width is
                        // 1024.
                        ancho = (int)((b0 | ((b1&0x3F)<<8)) + 1);
                        alto  = (int)(((b1>>6) | ((b2 | ((b3&0x0F)<<8))<<2)) + 1);
                        // Returns true without a positive check because the +1 already makes both
                        // sizes at least 1.
                        return true;
                    }
                    if (chunk == "VP8X")
                    {
                        // The extended layout stores width-1 and height-1 as 24-bit little-endian
                        // values at bytes 24–26 and 27–29.
                        ancho = (d[24] | (d[25]<<8) | (d[26]<<16)) + 1;
                        alto  = (d[27] | (d[28]<<8) | (d[29]<<16)) + 1;
                        return true;
                    }
                    return false;
                }

                // ── TIFF (Little/Big Endian) ──────────────────────────────────
                if (d.Length >= 8)
                {
                    // The two order bytes decide how every later 16- and 32-bit field is read.
                    bool le = (d[0] == 0x49 && d[1] == 0x49); // Intel = LE
                    bool be = (d[0] == 0x4D && d[1] == 0x4D); // Motorola = BE
                    if (le || be)
                    {
                        // U16 and U32 capture le, so one parser serves both byte orders.
                        int U16(int o) => le ? d[o] | (d[o+1]<<8) : (d[o]<<8) | d[o+1];
                        long U32(int o) => le
                            ? d[o] | ((long)d[o+1]<<8) | ((long)d[o+2]<<16) | ((long)d[o+3]<<24)
                            : ((long)d[o]<<24) | ((long)d[o+1]<<16) | ((long)d[o+2]<<8) | d[o+3];

                        // The first directory offset sits at byte 4. It must be past the 8-byte
                        // header and leave room for the 2-byte entry count.
                        long ifd = U32(4);
                        if (ifd < 8 || ifd + 2 > d.Length) return false;
                        int tags = U16((int)ifd);
                        long w = 0, h = 0;
                        for (int i = 0; i < tags; i++)
                        {
                            // Each entry is 12 bytes after the count. Entry 2 of a directory at
                            // offset 8 starts at 8 + 2 + 24 = 34.
                            int off = (int)(ifd + 2 + i * 12);
                            // A count larger than the buffer holds ends the loop rather than
                            // reading past the end.
                            if (off + 12 > d.Length) break;
                            int tag  = U16(off);
                            int type = U16(off + 2);
                            // Type 3 means a 16-bit value in the entry's value field; other types
                            // are read as 32 bits from the same place.
                            long v   = type == 3 ? U16(off + 8) : U32(off + 8);
                            // In the TIFF standard tag 0x0100 is image width and 0x0101 is image
                            // length, so later duplicates overwrite earlier ones.
                            if (tag == 0x0100) w = v;
                            if (tag == 0x0101) h = v;
                        }
                        // Missing width or height tags leave 0, which makes the method return
                        // false.
                        ancho = (int)long.Min(w, int.MaxValue);
                        alto  = (int)long.Min(h, int.MaxValue);
                        return ancho > 0 && alto > 0;
                    }
                }
            }
            catch { ancho = 0; alto = 0; }
            // Data matching none of the four headers ends here with both sizes at 0.
            return false;
        }

        // ============================================================
        // VerComprobantePago — cargar bytes en MemoryStream y devolver
        // el comprobante (imagen o PDF).
        // ============================================================
        [HttpGet("/api/EnlaceComercialPro/ver-comprobante-pago/{folio}")]
        public async Task<IActionResult> VerComprobantePago(string folio)
        {
            try
            {
                // Opened per request and disposed when the method returns.
                await using var conn = new SqlConnection(SD.GetCnnSAE());
                await conn.OpenAsync();

                // TOP 1 without ORDER BY: if several rows share the folio, any one with a path may
                // be chosen.
                var sql = @"SELECT TOP 1 p.RutaComprobante, p.FolioPago
                            FROM dbo.PagosContraRecibo p WITH (NOLOCK)
                            WHERE p.FolioPago = @folio AND p.RutaComprobante IS NOT NULL";
                await using var cmd = new SqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("@folio", folio);

                await using var rdr = await cmd.ExecuteReaderAsync();
                // A folio with no stored path answers 404 before any access check.
                if (!await rdr.ReadAsync())
                    return NotFound(new { error = "No se encontró comprobante para el pago indicado." });

                string ruta = rdr.GetString(rdr.GetOrdinal("RutaComprobante"));
                // Closed so the connection can run the next command.
                await rdr.CloseAsync();

                // 1. Validar autorización por CR — solo ExecuteScalarAsync simple
                var sqlCR = @"SELECT IdContraRecibo FROM dbo.PagosContraRecibo WITH (NOLOCK)
                              WHERE FolioPago = @folio AND RutaComprobante IS NOT NULL";
                await using var cmdCR = new SqlCommand(sqlCR, conn);
                cmdCR.Parameters.AddWithValue("@folio", folio);
                var idCROb = await cmdCR.ExecuteScalarAsync();
                // A null scalar becomes CR id 0, which internal roles still pass while portal
                // users fail the ownership check.
                int idCR = Convert.ToInt32(idCROb ?? 0);
                // Access is judged on the CR that owns the payment, not on anything the caller
                // sends besides the folio.
                if (!await UsuarioPuedeAccederCR(idCR))
                    return Forbid();

                // 2. Localizar archivo físico
                string nombreArchivo = Path.GetFileName(ruta);
                // Two candidates: the bare file name under the documents base folder, and the
                // stored path with leading slashes removed.
                var posibles = new[]
                {
                    Path.Combine(_rutaDocumentosXml.TrimEnd('\\', '/'), nombreArchivo),
                    ruta.TrimStart('/')
                };

                // Only candidates that resolve inside the documents folder are tried, and the
                // first existing one wins. Otherwise every subfolder is searched for that file
                // name, taking the first hit. With no hit the path is "".
                string archivoFisico = posibles.Where(RutaDentroDeDocumentos).FirstOrDefault(System.IO.File.Exists)
                    ?? System.IO.Directory.EnumerateFiles(_rutaDocumentosXml, nombreArchivo, SearchOption.AllDirectories)
                        .FirstOrDefault()
                    ?? "";

                // File.Exists("") is false, so the empty result above lands here as a 404.
                if (!System.IO.File.Exists(archivoFisico))
                    return NotFound(new { error = "El archivo del comprobante no se encuentra en el servidor." });

                // 3. Cargar bytes en MemoryStream propio
                var bytes   = await System.IO.File.ReadAllBytesAsync(archivoFisico);
                // File(stream, ...) hands the stream to the MVC result, which disposes it after
                // writing the response.
                var mstr    = new System.IO.MemoryStream(bytes);
                var extension = Path.GetExtension(nombreArchivo).ToLower();

                // 4. Imágenes → devolver FileResult directo
                if (extension is ".jpg" or ".jpeg")
                    return File(mstr, "image/jpeg", nombreArchivo);
                if (extension == ".png")
                    return File(mstr, "image/png", nombreArchivo);

                // 5. PDF → devolver el documento tal cual
                return File(mstr, "application/pdf", $"Comprobante_{folio}.pdf");
            }
            catch (Exception ex)
            {
                // Logs through Despacho.RegistrarLogExcepcion with a message from nsj.dltz, then
                // answers 500 with the exception text.
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(25250), Array.Empty<object>(), 0);
                return StatusCode(500, new { error = ex.Message });
            }
        }

        // =========================================================
        // HELPER PRIVADO: Validar que el archivo sea un PDF
        // =========================================================
        private bool IsValidPdf(IFormFile file)
        {
            // Null files and files under five bytes fail before any stream is opened.
            if (file == null || file.Length < 5) return false;
            // Disposing the BinaryReader also disposes the stream it was given.
            using var br = new System.IO.BinaryReader(file.OpenReadStream());
            // ReadBytes may return fewer than five bytes, but the length check above means a
            // normal upload yields all five.
            var header   = br.ReadBytes(5);
            // The verdict is whatever Despacho.EsFormatoArchivo returns for these first bytes with
            // selector 0.
            return Despacho.EsFormatoArchivo(new System.ReadOnlySpan<byte>(header), 0);
        }

        private string CarpetaDePagos(string rfc, string nombreCliente)
        {
            // The client segment is built from rfc and nombreCliente by nested
            // Despacho.TextoDeTresTextos calls with nsj.dltz texts.
            string carpetaCliente = Despacho.TextoDeTresTextos(Despacho.TextoDeTresTextos(rfc, nsj.dltz(8897), nombreCliente, 0), nsj.dltz(9190), nsj.dltz(8897), 2);
            // The company segment comes from the current company, or from a nsj.dltz text when
            // none is set.
            string empresaActual  = Despacho.TextoDeTresTextos(_companyContext.EmpresaActual ?? nsj.dltz(9189), nsj.dltz(9190), nsj.dltz(8897), 2);
            // Path parts in order: the documents base folder, a fixed nsj.dltz segment, company,
            // client, and the year from Despacho.AhoraLocal.
            string rutaCarpeta    = Despacho.CombinarRuta(new[] { _rutaDocumentosXml, nsj.dltz(9743), empresaActual, carpetaCliente, Despacho.AhoraLocal(0).Year.ToString() }, 2);
            // The folder is created when Despacho.ReglaTexto with selector 5 returns false for the
            // path, so callers can write into it at once.
            if (!Despacho.ReglaTexto(rutaCarpeta, 5)) Despacho.CrearCarpeta(rutaCarpeta, 0);
            return rutaCarpeta;
        }

        /// <summary>
        /// Takes the first claim for which Despacho.TextosDistintos with selector 1 holds. It then
        /// falls back to the identity name and finally to a fixed nsj.dltz text, so it never
        /// returns null.
        /// </summary>
        private string UsuarioActual() =>
            this.User?.Claims?.FirstOrDefault(c => Despacho.TextosDistintos(c.Type, nsj.dltz(6182), 1))?.Value
            ?? this.User?.Identity?.Name
            ?? nsj.dltz(3182);

        // ============================================================
        // HELPER PRIVADO: Borrar PDF huérfano del disco
        // ============================================================
        private void BorrarPdfHuerfano(string ruta)
        {
            // Returns without touching the disk when either Despacho check on the path holds,
            // before the containment test runs.
            if (Despacho.ReglaTexto(ruta, 0) || Despacho.TextosDistintos(ruta, nsj.dltz(25324), 1)) return;
            // Paths outside the documents folder are never deleted, whatever was stored in
            // RutaComprobante.
            if (!RutaDentroDeDocumentos(ruta)) return;
            // The delete runs only when Despacho.ReglaTexto with selector 3 holds. Failures are
            // logged, not thrown, so callers in finally blocks are not interrupted.
            try { if (Despacho.ReglaTexto(ruta, 3)) Despacho.BorrarArchivo(ruta, 2); }
            catch (Exception ex) { Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(25325), Array.Empty<object>(), 0); }
        }

        private bool RutaDentroDeDocumentos(string ruta)
        {
            try
            {
                // An empty base setting resolves against the process's current directory.
                string baseDir = Path.GetFullPath(string.IsNullOrEmpty(_rutaDocumentosXml) ? "." : _rutaDocumentosXml);
                // The trailing separator stops a sibling like "docs2" from passing as inside
                // "docs". Both "docs\" and "docs" normalise to "docs\".
                baseDir = Path.TrimEndingDirectorySeparator(baseDir) + Path.DirectorySeparatorChar;
                // GetFullPath collapses ".." segments, so "docs\..\x" resolves outside the base
                // and fails the prefix test. A relative path resolves against the current
                // directory.
                string completa = Path.GetFullPath(ruta);
                // The comparison ignores case, so a prefix that differs only in case still counts
                // as inside.
                return completa.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                // Null, empty or malformed paths make GetFullPath throw, and they are treated as
                // outside.
                return false;
            }
        }

        // =========================================================
        // SuperAdmin — puede modificar Contra Recibos (nuevos pagos).
        // Administrador/Gerente/Ejecutivo (internos) solo pueden VER.
        // Clientes Portal: Admin_Enlace también puede modificar ("cualquier usuario admin del portal").
        // =========================================================
        private static readonly string[] _wkRepCandidatos = new[] { nsj.dltz(9309), nsj.dltz(9310), nsj.dltz(9311) };
        /// <summary>
        /// Four entries taken from nsj.dltz when the class is first used, shared by every
        /// controller instance.
        /// </summary>
        private static readonly string[] _rolesModificarCR = new[] { nsj.dltz(3182), nsj.dltz(3184), nsj.dltz(3183), nsj.dltz(3736) };
        /// <summary>
        /// Six entries, also resolved once per process. UsuarioPuedeAccederCR uses its own literal
        /// list of role names rather than this field.
        /// </summary>
        private static readonly string[] _rolesInternos    = new[] { nsj.dltz(3182), nsj.dltz(3183), nsj.dltz(3184), nsj.dltz(3736), nsj.dltz(6426), nsj.dltz(4967) };


        // =========================================================
        // ENDPOINT: Subir comprobante PDF
        // =========================================================
        [HttpPost("/api/EnlaceComercialPro/subir-comprobante-pago")]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("UploadPolicy")]
        [Idempotency]
        public async Task<IActionResult> SubirComprobantePago(
            [FromForm] IFormFile archivoPdf,
            [FromForm] int? clienteIdManual = null,
            [FromForm] decimal? montoManual = null,
            [FromForm] string? fechaPagoManual = null)
        {
            // Every outcome, rejections and exceptions included, answers 200 with exito telling
            // success from failure.
            try
            {
                // A customer user may only name his own customer.
                if (clienteIdManual.HasValue) clienteIdManual = ScopeClienteId(clienteIdManual.Value);
                // The client id has already been scoped at this point, so an empty-file rejection
                // still applies the portal restriction first.
                if (archivoPdf == null || archivoPdf.Length == 0)
                    return Ok(new { exito = false, mensaje = "Debe seleccionar un archivo PDF e intentar leer con IA." });

                // A file that passes this header check is copied to disk next; nothing is written
                // before it.
                if (!IsValidPdf(archivoPdf))
                    return Ok(new { exito = false, mensaje = "El archivo no es un PDF válido." });

                // GetFileName drops any directory part the client sent with the upload name.
                string nombreOriginal    = Path.GetFileName(archivoPdf.FileName);
                // The tick prefix keeps two uploads with the same name from colliding in the temp
                // folder.
                string nombreTempOriginal = $"TEMP_{DateTime.Now.Ticks}_{nombreOriginal}";
                string rutaAnalisis      = Path.Combine(System.IO.Path.GetTempPath(), nombreTempOriginal);

                // The temp copy is what the hash, extractor and OCR steps read, and it is what
                // later moves to the client folder.
                using (var stream = new FileStream(rutaAnalisis, FileMode.Create))
                    await archivoPdf.CopyToAsync(stream);

                double confianzaFinal   = 0;
                int    clienteIdDetectado = 0;   // declarado fuera del if para estar en scope
                string rutaFinalGuardada = "";
                // The extractor is resolved from request services on every call rather than
                // injected.
                var apiService          = HttpContext.RequestServices.GetRequiredService<EnlaceComercialPro.Modulos.Finanzas.Servicios.ApiExtractorService>();

                // ── VALIDACIÓN MáNUAL-NO-IA ─────────────────────────────────
                if (clienteIdManual.HasValue && clienteIdManual.Value > 0
                    && montoManual.HasValue && !string.IsNullOrWhiteSpace(fechaPagoManual))
                {
                    clienteIdDetectado = clienteIdManual.Value;

                    using (var connManual = new SqlConnection(SD.GetCnnSAE()))
                    {
                        await connManual.OpenAsync();

                        // Verificar que el cliente existe
                        var cmdChkCli = new SqlCommand(
                            "SELECT COUNT(*) FROM dbo.admClientes WITH (NOLOCK) WHERE CIDCLIENTE = @cid", connManual);
                        cmdChkCli.Parameters.AddWithValue("@cid", clienteIdManual.Value);
                        // A client id not found in admClientes stops the manual flow before any
                        // file handling.
                        int existeCliente = Convert.ToInt32(await cmdChkCli.ExecuteScalarAsync());
                        if (existeCliente == 0)
                            return Ok(new { exito = false, mensaje = "La empresa seleccionada no existe en SAE." });

                        // Verificar que la empresa coincide con el comprobante (nombre del beneficiario en el PDF)
                        var datoIA     = apiService.ExtraerDatos(rutaAnalisis);
                        var nombreIA   = datoIA?.Cliente?.Trim() ?? "";
                        if (!string.IsNullOrWhiteSpace(nombreIA))
                        {
                            var cmdNombreCli = new SqlCommand(
                                @"SELECT CRAZONSOCIAL FROM dbo.admClientes WITH (NOLOCK) WHERE CIDCLIENTE = @cid", connManual);
                            cmdNombreCli.Parameters.AddWithValue("@cid", clienteIdManual.Value);
                            var rzoCliente = (await cmdNombreCli.ExecuteScalarAsync())?.ToString()?.Trim().ToUpper() ?? "";
                            // Upper-cased names match when either contains the other, or when each
                            // of the first three words of the extracted name occurs in the
                            // business name. "NORTE SUR SA" matches "GRUPO NORTE SUR SA DE CV" by
                            // containment. An empty business name is contained in any text, so it
                            // always matches.
                            bool coincide = rzoCliente.Contains(nombreIA.ToUpper())
                                         || nombreIA.ToUpper().Contains(rzoCliente)
                                         || nombreIA.ToUpper().Split(' ').Take(3).All(w => rzoCliente.Contains(w));
                            if (!coincide)
                                return Ok(new { exito = false, mensaje = $"El PDF es de \"{nombreIA}\" pero seleccionaste \"{rzoCliente}\". Deben coincidir." });
                        }

                        // Manual uploads report full confidence because nothing was inferred.
                        confianzaFinal = 1.0; // Manual = confianza perfecta
                    }
                }
                else
                {
                    // ── VALIDACIÓN IA CON IMAGE HASH ───────────────────────────

                    // ── NIVEL 1: Hash de bytes del archivo ────────────────────
                    string pdfHash;
                    // SHA-256 of the temp copy, as upper-case hex from Convert.ToHexString, is the
                    // key for the exact-duplicate check.
                    using (var sha256 = SHA256.Create())
                    using (var arkvStream = new FileStream(rutaAnalisis, FileMode.Open, FileAccess.Read))
                    {
                        var hashBytes = sha256.ComputeHash(arkvStream);
                        pdfHash = Convert.ToHexString(hashBytes);
                    }

                    // Extraer fecha del PDF para cruzar con referencia + monto
                    string fechaExtraida = "";
                    try
                    {
                        // Extractor errors here are swallowed and leave the date empty.
                        var datoPrev = apiService.ExtraerDatos(rutaAnalisis);
                        fechaExtraida = datoPrev?.Fecha ?? "";
                    }
                    catch { }

                    // Verificar duplicados en BD:
                    // 1° Por hash del archivo (mismo PDF exacto)
                    // 2° Por referencia + monto + fecha (mismo comprobante regenerado con distinto contenido binario)
                    using (var connHash = new SqlConnection(SD.GetCnnSAE()))
                    {
                        // Any stored payment with the same file hash rejects the upload before OCR
                        // or the AI call.
                        await connHash.OpenAsync();

                        // 1° — hash exacto
                        var cmdChkHash = new SqlCommand(
                            "SELECT TOP 1 IdPagoContraRecibo FROM dbo.PagosContraRecibo WITH (NOLOCK) WHERE PdfHash = @h",
                            connHash);
                        cmdChkHash.Parameters.AddWithValue("@h", pdfHash);
                        if (await cmdChkHash.ExecuteScalarAsync() != null)
                            return Ok(new { exito = false, mensaje = "Este comprobante ya fue registrado en Enlace anteriormente." });
                    }

                    // ── NIVEL 2: OCR → buscar firmas registradas con la misma referencia ────
                    var ocrResult = await EnlaceComercialPro.Modulos.Finanzas.Servicios.Firmilla.
                        ExtraerDatosPdfAsync(rutaAnalisis);

                    // A blank OCR reference skips the signature check entirely.
                    string referenciaOCR = ocrResult.Referencia?.Trim() ?? "";

                    if (!string.IsNullOrWhiteSpace(referenciaOCR))
                    {
                        using var connSig = new SqlConnection(SD.GetCnnSAE());
                        await connSig.OpenAsync();

                        // Obtener todas las firmas en el mismo lote
                        var cmdRows = new SqlCommand(@"
                            SELECT FirmaOCR FROM dbo.PagosContraRecibo WITH (NOLOCK)
                            WHERE ReferenciaPago = @ref AND FirmaOCR IS NOT NULL AND FirmaOCR != ''", connSig);
                        // The query already excludes NULL and empty signatures, so any returned
                        // row rejects the upload.
                        cmdRows.Parameters.AddWithValue("@ref", referenciaOCR);
                        using var rdrSig = await cmdRows.ExecuteReaderAsync();

                        while (await rdrSig.ReadAsync())
                        {
                            var sigStr = rdrSig.IsDBNull(0) ? "" : rdrSig.GetString(0);
                            if (!string.IsNullOrWhiteSpace(sigStr))
                            {
                                // The reader is closed before returning; the using declaration
                                // would also dispose it.
                                await rdrSig.CloseAsync();
                                return Ok(new { exito = false, mensaje = "Este comprobante ya fue registrado en Enlace anteriormente." });
                            }
                        }
                        await rdrSig.CloseAsync();
                    }

                    // Llamar a la IA con el archivo y su hash
                    var resultado = await apiService.EnviarComprobanteAIAsync(
                        archivoPdf, rutaAnalisis, pdfHash);

                    // The service's own message goes back to the caller unchanged.
                    if (!resultado.Exito)
                        return Ok(new { exito = false, mensaje = resultado.Mensaje });

                    // The detected client and confidence drive the folder name and the CR matching
                    // below.
                    clienteIdDetectado = resultado.ClienteId;
                    confianzaFinal     = resultado.Confianza;
                }

                // ── Calcular MontoAplicar y MontoPagado (FIEL AL OLD) ──

                // ── Cruzar el PDF con el plan de pagos ───────────────
                decimal montoAplicarFinal = 0,
                        montoPendienteFinal = 0,
                        montoPagadoOriginalFinal = 0;
                bool flujoExitoso = false;

                // En modo manual el monto viene del form, no del PDF
                string referencia;
                // montoPDF: lo define el IF/ELSE siguiente (manual → montoManual, IA → monto registrado del comprobante).
                decimal montoPDF;
                // Repeats the manual-mode test from the first branch; both conditions must change
                // together or the two phases disagree.
                if (clienteIdManual.HasValue && clienteIdManual.Value > 0
                    && montoManual.HasValue && !string.IsNullOrWhiteSpace(fechaPagoManual))
                {
                    referencia = "";
                    // In manual mode the amount comes from the form and no reference is taken from
                    // the document.
                    montoPDF   = montoManual.Value;

                    // Rename temp → nombre con cliente detectado
                    using (var connR = new SqlConnection(SD.GetCnnSAE()))
                    {
                        await connR.OpenAsync();
                        var cmdRFC = new SqlCommand(
                            "SELECT CRFC FROM dbo.admClientes WITH (NOLOCK) WHERE CIDCLIENTE = @id", connR);
                        cmdRFC.Parameters.AddWithValue("@id", clienteIdDetectado);
                        // The RFC and name feed the folder and file name; a missing client row
                        // gives "" for each.
                        var rfcC = (string)(await cmdRFC.ExecuteScalarAsync() ?? "");

                        // The name comes from the client's most recent document, so a client with
                        // no documents gets an empty name.
                        var cmdNOM = new SqlCommand(@"
                            SELECT TOP 1 c.CRAZONSOCIAL FROM dbo.admDocumentos d WITH (NOLOCK)
                            JOIN dbo.admClientes c WITH (NOLOCK) ON c.CIDCLIENTE = d.CIDCLIENTE
                            WHERE c.CIDCLIENTE = @id ORDER BY d.CFECHA DESC", connR);
                        cmdNOM.Parameters.AddWithValue("@id", clienteIdDetectado);
                        var nomC = (string)(await cmdNOM.ExecuteScalarAsync() ?? "");

                        var carpeta = CarpetaDePagos(rfcC, nomC);
                        // File names follow RFC_name_ticks.pdf, so names differ per upload even
                        // for the same client.
                        var nombreFinal = $"{rfcC}_{nomC}_{DateTime.Now.Ticks}.pdf";
                        var rutaFinalTmp = Path.Combine(carpeta, nombreFinal);

                        if (System.IO.File.Exists(rutaAnalisis))
                        {
                            // An existing file with the same target name is replaced by the move.
                            if (System.IO.File.Exists(rutaFinalTmp)) System.IO.File.Delete(rutaFinalTmp);
                            // After the move the temp file no longer exists, so later cleanup of
                            // rutaAnalisis finds nothing.
                            System.IO.File.Move(rutaAnalisis, rutaFinalTmp);
                        }
                        // The returned path is set even if the temp file was already gone and
                        // nothing was moved.
                        rutaFinalGuardada = rutaFinalTmp;
                    }

                    // Manual uploads apply the whole amount, and their pending balance stays 0.
                    // The response therefore sets comprobanteNoValido and mostrarModal to true.
                    montoAplicarFinal     = montoPDF;
                    montoPendienteFinal   = 0;
                    montoPagadoOriginalFinal = montoPDF;
                    flujoExitoso = true;
                }
                else
                {
                    // ── Image hash: calcular sobre el file subido (mismo que se
                    //    guardará en Portal_CE_ImagenLogo). Si no existe registro
                    //    en _Recibos, el PDF NO corresponde a la empresa. ──────
                    string pdfHash = "";
                    try
                    {
                        // Hashed again from the uploaded form file. The bytes are the same as the
                        // temp copy, so the value matches the first hash in this flow.
                        using var shaHash = System.Security.Cryptography.SHA256.Create();
                        using var streamHash = archivoPdf.OpenReadStream();
                        var hashBytes = shaHash.ComputeHash(streamHash);
                        pdfHash = Convert.ToHexString(hashBytes);
                    }
                    catch { pdfHash = ""; }

                    referencia = "";
                    montoPDF   = 0m;
                    DateTime fechaPDF = DateTime.Now.Date;
                    bool cruzarPlan = false;

                    if (!string.IsNullOrWhiteSpace(pdfHash))
                    {
                        await using var connIH = new SqlConnection(SD.GetCnnSAE());
                        await connIH.OpenAsync();
                        // Only rows stored with the 'Recibos' analysis type and the same hash
                        // count as a known receipt.
                        const string sqlVal = @"
                            SELECT TOP 1 Referencia, Monto, Fecha
                            FROM dbo.Portal_CE_ImagenLogo
                            WHERE Hash = @h AND TipoAnalisis = 'Recibos'";
                        await using var cmdV = new SqlCommand(sqlVal, connIH);
                        cmdV.Parameters.AddWithValue("@h", pdfHash);
                        await using var rdrV = await cmdV.ExecuteReaderAsync();
                        if (await rdrV.ReadAsync())
                        {
                            referencia = rdrV["Referencia"]?.ToString() ?? "";
                            // A NULL amount becomes 0, which fails the cruzarPlan test, so the
                            // receipt is treated as unknown.
                            montoPDF   = rdrV["Monto"] != DBNull.Value ? Convert.ToDecimal(rdrV["Monto"]) : 0m;
                            // A NULL date falls back to today, which sets the matching window
                            // below.
                            fechaPDF   = rdrV["Fecha"] != DBNull.Value
                                ? Convert.ToDateTime(rdrV["Fecha"]).Date
                                : DateTime.Now.Date;
                            // A known hash with a zero or negative amount still counts as not
                            // matching the company.
                            cruzarPlan = montoPDF > 0;
                        }
                    }

                    // Unknown or zero-amount receipts are refused here, before any file move or CR
                    // matching.
                    if (!cruzarPlan)
                        return Ok(new { exito = false,
                            mensaje = "El comprobante no corresponde a la empresa seleccionada. Verifique." });

                    // Always true at this point, since the false case returned just above.
                    if (cruzarPlan)
                    {
                        // Rename temp → nombre con cliente
                        using (var connR = new SqlConnection(SD.GetCnnSAE()))
                        {
                            await connR.OpenAsync();
                            var cmdRFC = new SqlCommand("SELECT CRFC FROM dbo.admClientes WITH (NOLOCK) WHERE CIDCLIENTE = @id", connR);
                            cmdRFC.Parameters.AddWithValue("@id", clienteIdDetectado);
                            var rfcC = (string)(await cmdRFC.ExecuteScalarAsync() ?? "");

                            var cmdNOM = new SqlCommand(@"SELECT TOP 1 c.CRAZONSOCIAL FROM dbo.admDocumentos d WITH (NOLOCK)
                                JOIN dbo.admClientes c WITH (NOLOCK) ON c.CIDCLIENTE = d.CIDCLIENTE
                                WHERE c.CIDCLIENTE = @id ORDER BY d.CFECHA DESC", connR);
                            cmdNOM.Parameters.AddWithValue("@id", clienteIdDetectado);
                            var nomC = (string)(await cmdNOM.ExecuteScalarAsync() ?? "");

                            var carpeta = CarpetaDePagos(rfcC, nomC);
                            var nombreFinal = $"{rfcC}_{nomC}_{DateTime.Now.Ticks}.pdf";
                            var rutaFinalTmp = Path.Combine(carpeta, nombreFinal);

                            if (System.IO.File.Exists(rutaAnalisis))
                            {
                                if (System.IO.File.Exists(rutaFinalTmp)) System.IO.File.Delete(rutaFinalTmp);
                                System.IO.File.Move(rutaAnalisis, rutaFinalTmp);
                            }
                            rutaFinalGuardada = rutaFinalTmp;
                        }

                        // 7. Cruzar con CRs
                        var sqlCruce = @"
                            SELECT
                                cr.IdContraRecibo,
                                cr.NumeroCR,
                                ISNULL(SUM(det.CImporte), 0)      AS TotalCR,
                                ISNULL(SUM(pag.MontoAplicado), 0) AS PagadoHastaAhora,
                                ISNULL(SUM(det.CImporte), 0) - ISNULL(SUM(pag.MontoAplicado), 0) AS MontoPendiente
                            FROM   dbo.admDocumentosModelo aux      WITH (NOLOCK)
                            INNER JOIN dbo.admDocumentos   docFac   WITH (NOLOCK) ON aux.CIDDOCUMENTOORIGEN = docFac.CIDDOCUMENTO
                            INNER JOIN dbo.admDocumentos   docPago  WITH (NOLOCK) ON aux.CIDDOCUMENTO        = docPago.CIDDOCUMENTO
                            INNER JOIN dbo.ContraRecibos   cr       WITH (NOLOCK) ON aux.CSERIEDOCUMENTO     = cr.SerieDocumento
                                                                                 AND aux.CFOLIO              = cr.Folio
                            INNER JOIN dbo.admDocumentosDet det     WITH (NOLOCK) ON docFac.CIDDOCUMENTO     = det.CIDDOCUMENTO
                            LEFT  JOIN dbo.PagosContraRecibo pag    WITH (NOLOCK) ON pag.IdContraRecibo       = cr.IdContraRecibo
                            WHERE  docFac.CIDCLIENTE = @cliente
                            AND docFac.CFECHA >= DATEADD(day,-30,@fecPago) AND docFac.CFECHA <= DATEADD(day,3,@fecPago)
                            AND docPago.CFECHA >= DATEADD(day,-30,@fecPago) AND docPago.CFECHA <= DATEADD(day,3,@fecPago)
                            GROUP  BY cr.IdContraRecibo, cr.NumeroCR
                            HAVING (ISNULL(SUM(det.CImporte),0) - ISNULL(SUM(pag.MontoAplicado),0)) > 0
                            ORDER  BY cr.NumeroCR";

                        using (var connCruce = new SqlConnection(SD.GetCnnSAE()))
                        {
                            await connCruce.OpenAsync();
                            var cmdCruce = new SqlCommand(sqlCruce, connCruce);
                            cmdCruce.Parameters.AddWithValue("@cliente", clienteIdDetectado);
                            cmdCruce.Parameters.AddWithValue("@fecPago", fechaPDF);

                            // Column 4 is MontoPendiente. No matching CR leaves the sum at 0.
                            await using var rdrC = await cmdCruce.ExecuteReaderAsync();
                            decimal sumaPendiente = 0;
                            while (await rdrC.ReadAsync())
                                sumaPendiente += rdrC.GetDecimal(4);

                            montoPendienteFinal      = sumaPendiente;
                            // Applies no more than the receipt amount or the total pending. A
                            // receipt of 5,000.00 against 3,200.00 pending applies 3,200.00, and
                            // the original stays 5,000.00.
                            montoAplicarFinal        = Math.Min(montoPDF, montoPendienteFinal);
                            // The receipt amount is kept as the original even when less is
                            // applied.
                            montoPagadoOriginalFinal = montoPDF;
                            flujoExitoso             = true;
                        }
                    }
                } // ← cierre del if/else MANUAL vs IA

                // ── CSV -EXENCION — revalidación SOLO en flujo IA ──────
                // En flujo manual ya se valida clienteId+monto+fecha arriba → no re-ejecutar
                if (!(clienteIdManual.HasValue && clienteIdManual.Value > 0))
                {
                    try
                    {
                        var csvService = HttpContext.RequestServices
                            .GetRequiredService<CsvHistorialService>();
                        // The cancellation check uses the original upload name, not the stored
                        // file.
                        var valCancel = await csvService.ValidarTransferenciaCanceladaAsync(nombreOriginal);
                        if (valCancel.EsCancelado)
                        {
                            if (System.IO.File.Exists(rutaAnalisis))
                                System.IO.File.Delete(rutaAnalisis);
                            // A cancelled transfer rejects the upload after the file has already
                            // been moved to the client folder.
                            return Ok(new { exito = false, mensaje = $"Comprobante rechazado: {valCancel.Motivo}" });
                        }
                    }
                    catch (Exception ex) { _logger.LogWarning(ex, "[Revalidacion Cancelado] Error"); }
                }

                // The audit entry is written only after all checks pass, just before the success
                // response.
                await AuditoriaController.RegistrarEvento(_companyContext.EmpresaActual, "Finanzas", "CR_PagoCargado",
                    $"Se registró comprobante de pago: {nombreOriginal}", null, null, "Alta");
                return Ok(new {
                    exito              = true,
                    mensaje            = "Comprobante procesado correctamente.",
                    confianza          = confianzaFinal,
                    ruta               = rutaFinalGuardada,
                    montoPendiente     = montoPendienteFinal,
                    montoAplicar       = montoAplicarFinal,
                    montoPagado        = (montoPagadoOriginalFinal > 0)
                                            ? montoPagadoOriginalFinal
                                            : (montoAplicarFinal > 0 ? montoAplicarFinal : (montoPendienteFinal > 0 ? montoPendienteFinal : 0)),
                    montoPagadoOriginal= montoPagadoOriginalFinal,
                    referenciaDetectada= "",   // vacío por defecto; solo el AI del ApiExtractorService puede poblarlo
                    comprobanteNoValido= montoPendienteFinal <= 0,
                    mostrarModal       = montoPendienteFinal <= 0,
                    flujoExitoso       = flujoExitoso,
                    plazoMsg           = "",
                    mismaFecha         = true,
                    diasDiferencia     = 0
                });
            }
            catch (Exception ex)
            {
                // Exceptions answer 200 with the raw message, matching the other endpoints here.
                return Ok(new { exito = false, mensaje = ex.Message });
            }
        }

        // =========================================================
        // ENDPOINT: Eliminar pago
        // =========================================================
        [HttpDelete("/api/EnlaceComercialPro/eliminar-pago/{folio}")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador,Gerente")]
        public async Task<IActionResult> EliminarPago(string folio)
        {
            try
            {
                // The class-level role attribute limits this endpoint to Admin, SuperAdmin,
                // Administrador and Gerente.
                await using var conn = new SqlConnection(SD.GetCnnSAE());
                await conn.OpenAsync();

                int    idCR              = 0;
                decimal montoPago        = 0;
                decimal totalPagado      = 0;
                string  referencia       = "";
                DateTime? fechaPagoOrig  = null;
                string? rutaComprobante  = null;

                // ── Leer metadata y ruta físicamente del comprobante ──────────────
                var sqlMeta = @"SELECT IdContraRecibo, MontoPago, ReferenciaPago, FechaPago, RutaComprobante
                                FROM dbo.PagosContraRecibo WITH (NOLOCK)
                                WHERE FolioPago = @folio";
                // Reads the first row with the folio. An unknown folio answers exito false, not
                // 404.
                var cmdMeta = new SqlCommand(sqlMeta, conn);
                cmdMeta.Parameters.AddWithValue("@folio", folio);
                using (var rdrMeta = await cmdMeta.ExecuteReaderAsync())
                {
                    if (!await rdrMeta.ReadAsync())
                        return Ok(new { exito = false, mensaje = "No se encontró el pago indicado." });
                    // The CR id is read as a 32-bit integer; the money fields and texts tolerate
                    // NULLs.
                    idCR           = rdrMeta.GetInt32(0);
                    montoPago      = rdrMeta.IsDBNull(1) ? 0 : rdrMeta.GetDecimal(1);
                    referencia     = rdrMeta.IsDBNull(2) ? "" : rdrMeta.GetString(2);
                    fechaPagoOrig  = rdrMeta.IsDBNull(3) ? null : rdrMeta.GetDateTime(3);
                    rutaComprobante= rdrMeta.IsDBNull(4) ? null : rdrMeta.GetString(4);
                }

                // ── Leer totalPagado aparte (sintaxis simple) ────────────────────
                var sqlTotal = @"SELECT ISNULL(SUM(MontoAplicado), 0) AS TotalPagado
                                  FROM dbo.PagosContraRecibo WITH (NOLOCK)
                                  WHERE IdContraRecibo = @idCR";
                var cmdTotal = new SqlCommand(sqlTotal, conn);
                cmdTotal.Parameters.AddWithValue("@idCR", idCR);
                // The direct cast works because ISNULL makes the sum non-null. It unboxes only if
                // the column type is decimal.
                totalPagado = (decimal)(await cmdTotal.ExecuteScalarAsync());

                // ── GUARD: CR cerrada → solo SuperAdmin puede bajar MontoPago ────
                var esSuperAdmin = User.IsInRole("SuperAdmin") || User.IsInRole("Administrador");
                var sqlStatus = @"SELECT ISNULL(Status, '') FROM dbo.ContraRecibos WITH (NOLOCK) WHERE IdContraRecibo = @id";
                var cmdStatus = new SqlCommand(sqlStatus, conn);
                cmdStatus.Parameters.AddWithValue("@id", idCR);
                var statusActual = (await cmdStatus.ExecuteScalarAsync())?.ToString()?.Trim().ToUpper() ?? "";
                // With the endpoint's role list, only Admin and Gerente can be stopped by this
                // guard.
                if (statusActual == "CERRADO" && !esSuperAdmin)
                    return Ok(new { exito = false, mensaje = "La Contra-Recibo está cerrada. Solo un SuperAdmin puede eliminar pagos de un CR cerrado." });

                // ── GUARD: monto real > monto informado → cualquier user puede bajar MontoPago ──
                decimal montoRealVsInformado = 0;
                // Sums the CR's invoice detail amounts plus tax rows with CIDIMPUESTO 2 and rate
                // 16, minus the CR's MontoPago. A positive result means the real amount exceeds
                // the reported one.
                var sqlVsInformado = @"
                    SELECT ISNULL(SUM(det.CImporte), 0) + ISNULL(SUM(tax.CImporte), 0) - ISNULL(cr.MontoPago, 0)
                    FROM dbo.admDocumentosModelo aux WITH (NOLOCK)
                    JOIN dbo.admDocumentos    docFac ON aux.CIDDOCUMENTOORIGEN = docFac.CIDDOCUMENTO
                    JOIN dbo.admDocumentos   docPago ON aux.CIDDOCUMENTO      = docPago.CIDDOCUMENTO
                    JOIN dbo.ContraRecibos      cr  ON aux.CSERIEDOCUMENTO    = cr.SerieDocumento AND aux.CFOLIO = cr.Folio
                    JOIN dbo.admDocumentosDet  det  ON docFac.CIDDOCUMENTO    = det.CIDDOCUMENTO
                    LEFT JOIN dbo.admDocumentosImpuestos tax ON docFac.CIDDOCUMENTO = tax.CIDDOCUMENTO
                      AND tax.CIDIMPUESTO = 2 AND tax.CTASATIMPUESTO = 16
                    WHERE cr.IdContraRecibo = @id
                    GROUP BY cr.MontoPago";
                var cmdVsInfo = new SqlCommand(sqlVsInformado, conn);
                cmdVsInfo.Parameters.AddWithValue("@id", idCR);
                // Calcular monto real vs informado (PAGADO o EN_REVISION)
                var pagosCheckInfo = await ObtenerPagosContraRecibo(conn, idCR);
                // True only when the CR has at least one payment and none of them is marked
                // EsPagoClaro.
                bool soloInformados = pagosCheckInfo.Count > 0 && pagosCheckInfo.All(p => !p.EsPagoClaro);
                var obsRaw = await cmdVsInfo.ExecuteScalarAsync();
                // A CR with no linked documents returns no row, so the difference is 0 and does
                // not allow deletion.
                montoRealVsInformado = obsRaw != DBNull.Value && obsRaw != null ? Convert.ToDecimal(obsRaw) : 0;
                bool tieneMontoRealMayor = montoRealVsInformado > 0m;

                // Permitir borrar si el monto real supera lo informado O si todos los pagos son informados (EN_REVISION/INFORMADO)
                if (statusActual == "CERRADO" && !tieneMontoRealMayor && !soloInformados)
                    return Ok(new { exito = false, mensaje = "La Contra-Recibo está cerrada. Solo puedes bajar el MontoPago si existe un complemento de pago en blanco (monto real mayor al informado)." });

                // ── Eliminar pago + actualizar CR ────────────────────────────────
                var sqlDel = @"BEGIN TRY BEGIN TRANSACTION;
                    DELETE FROM dbo.PagosContraRecibo WHERE FolioPago = @folio;

                    -- Nuevo saldo después de borrar
                    DECLARE @Saldo DECIMAL(18,2) = (
                        SELECT ISNULL(MontoTotalCobrar, 0) - ISNULL(SUM(MontoAplicado), 0)
                        FROM dbo.ContraRecibos cr WITH (NOLOCK)
                        LEFT JOIN dbo.PagosContraRecibo p WITH (NOLOCK) ON p.IdContraRecibo = cr.IdContraRecibo
                        WHERE cr.IdContraRecibo = @id
                        GROUP BY cr.MontoTotalCobrar
                    );

                    UPDATE dbo.ContraRecibos
                    SET MontoPagado = (
                            SELECT ISNULL(SUM(MontoAplicado), 0)
                            FROM dbo.PagosContraRecibo
                            WHERE IdContraRecibo = @id
                        ),
                        MontoAPagar = CAST(@Saldo AS DECIMAL(18,2)),
                        Status = CASE WHEN @Saldo <= 0.01 THEN 'CERRADO' ELSE 'En Revisión' END
                    WHERE IdContraRecibo = @id;
                COMMIT; END TRY BEGIN CATCH IF @@TRANCOUNT > 0 ROLLBACK; THROW; END CATCH";
                var cmdDel = new SqlCommand(sqlDel, conn);
                cmdDel.Parameters.AddWithValue("@folio", folio);
                cmdDel.Parameters.AddWithValue("@id",    idCR);
                // The delete and the CR update are committed before the file is touched, so a file
                // failure cannot undo them.
                await cmdDel.ExecuteNonQueryAsync();

                // ── Eliminar archivo físico ──────────────────────────────────────
                if (!string.IsNullOrWhiteSpace(rutaComprobante))
                {
                    try
                    {
                        string nombreArchivo = Path.GetFileName(rutaComprobante);
                        // Uses the same candidates as VerComprobantePago but without the recursive
                        // search, so a file stored elsewhere under the base stays on disk.
                        var posibles = new[]
                        {
                            Path.Combine(_rutaDocumentosXml.TrimEnd('\\', '/'), nombreArchivo),
                            rutaComprobante.TrimStart('/')
                        };
                        // Candidates outside the documents folder are filtered out before any
                        // existence check or delete.
                        string archivoFisico = posibles.Where(RutaDentroDeDocumentos).FirstOrDefault(System.IO.File.Exists) ?? "";
                        if (!string.IsNullOrWhiteSpace(archivoFisico) && System.IO.File.Exists(archivoFisico))
                            System.IO.File.Delete(archivoFisico);
                    }
                    catch (Exception exFile)
                    {
                        // A failed file delete is only logged; the response still reports the
                        // payment as deleted.
                        _logger.LogWarning(exFile, "No se pudo borrar archivo físico del comprobante: {ruta}", rutaComprobante);
                    }
                }

                // ── Auditoría ────────────────────────────────────────────────────
                await AuditoriaController.RegistrarEvento(_companyContext.EmpresaActual ?? "", "Finanzas", "CR_PagoBaja", $"Eliminación de pago folio={folio} CR={idCR} monto={montoPago:F2} referencia={referencia}", null, null, "Baja");

                return Ok(new { exito = true, mensaje = "Pago eliminado.", idContraRecibo = idCR });
            }
            catch (Exception ex)
            {
                return Ok(new { exito = false, mensaje = ex.Message });
            }
        }

        // =========================================================
        // ENDPOINT: Actualizar pago — confirmar comprobante procesado + estatus CR
        // =========================================================
        [HttpPost("/api/EnlaceComercialPro/actualizar-pago-procesado")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ActualizarPagoProcesado([FromBody] ActualizarPagoRequest req)
        {
            try
            {
                await using var conn = new SqlConnection(SD.GetCnnSAE());
                await conn.OpenAsync();

                // ── 1. Actualizar el pago (BEGIN TRANSACTION) ───────────────────────
                var sqlUp = @"BEGIN TRY
                              BEGIN TRANSACTION;
                              UPDATE dbo.PagosContraRecibo
                                 SET EnBD = 1
                               WHERE FolioPago = @fp;

                              -- Recalcular estatus desde saldo
                              DECLARE @Nuevo DECIMAL(18,2) = (
                                  SELECT ISNULL(MontoTotalCobrar, 0) - ISNULL(SUM(MontoAplicado), 0)
                                  FROM dbo.ContraRecibos cr WITH (NOLOCK)
                                  LEFT JOIN dbo.PagosContraRecibo p WITH (NOLOCK) ON p.IdContraRecibo = cr.IdContraRecibo
                                  WHERE cr.IdContraRecibo = @cr
                                  GROUP BY cr.MontoTotalCobrar
                              );

                              UPDATE dbo.ContraRecibos
                                 SET Status = CASE WHEN @Nuevo <= 0.01 THEN 'CERRADO' ELSE 'EN REVISIÓN' END
                               WHERE IdContraRecibo = @cr;

                              COMMIT;
                              END TRY
                              BEGIN CATCH
                              IF @@TRANCOUNT > 0 ROLLBACK;
                              THROW;
                              END CATCH";

                var cmdUp = new SqlCommand(sqlUp, conn);
                // The folio and CR id come separately from the request. The status recomputed is
                // that of the CR sent, not one looked up from the folio.
                cmdUp.Parameters.AddWithValue("@fp", req.FolioPago);
                cmdUp.Parameters.AddWithValue("@cr", req.IdContraRecibo);
                // A folio that matches no row changes nothing, yet the CR status is still
                // recomputed and success is reported.
                await cmdUp.ExecuteNonQueryAsync();

                // ── 2. Auditoría ────────────────────────────────────────────────────
                await AuditoriaController.RegistrarEvento(_companyContext.EmpresaActual ?? "", "Finanzas", "CR_PagoProcesadoActualizado", $"Pago procesado actualizado folio={req.FolioPago} CR={req.IdContraRecibo}", null, null, "Modificacion");

                // Success is reported whenever the batch finishes without error, whatever rows it
                // touched.
                return Ok(new { exito = true, mensaje = "Pago actualizado." });
            }
            catch (Exception ex)
            {
                // Errors answer 200 with the exception message, as in the other payment endpoints.
                return Ok(new { exito = false, mensaje = ex.Message });
            }
        }

        /// <summary>
        /// Holds a document id, two folio texts that default to empty, and an error text.
        /// </summary>
        private sealed class ResultadoDocumento
        {
            public long DocumentID { get; set; }
            public string FolioBd { get; set; } = "";
            public string FolioCompleto { get; set; } = "";
            public string Error { get; set; }
        }
    }
}
