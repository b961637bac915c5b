/*
 * Confirms a received payment as a partial payment. It refuses the request when the client already
 * has a pending partial payment, loads the payment with its client, and reads the stored
 * acknowledgement JSON to find previously credited invoices and a balance amount. It then writes a
 * new ECP_PagosParciales header with Status 0, followed by a document row and a manifest row. Both
 * of those rows are keyed by the header's identity value, so they must come after the header
 * insert. Finally it reassigns the previously credited invoice lines to that header and marks the
 * original reception as PAGO_PARCIAL.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Security.Claims;

namespace EnlaceComercialPro.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// Uses FolioRecepcion, NuevasFacturas and NuevoMonto from the body. It returns 400 when a
        /// pending partial payment exists, 404 when the folio has no payment joined to a client,
        /// and 200 with the new header id otherwise.
        /// </summary>
        [HttpPost("/api/EnlaceComercialPro/confirmar-pago-parcial")]
        public async Task<IActionResult> ConfirmarPagoParcial([FromBody] PagoParcialRequest req)
        {
            using SqlConnection db = new SqlConnection(_connectionString);

            // The name falls back from the GivenName claim to the identity name, then to
            // "Sistema". It is stored as SolicitanteNombre in the header.
            string currentUser = User.FindFirst(ClaimTypes.GivenName)?.Value ?? User.Identity?.Name ?? "Sistema";

            // 0. Validar que no hay pago parcial ya pendiente de confirmar para este cliente
            var existePendiente = await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM ECP_PagosParciales
                  WHERE CodigoCliente = (
                      SELECT CODIGOCLIENTE FROM ECP_PagosRecibidos WHERE FolioRecepcion = @folio
                  ) AND Status = 0",
                new { folio = req.FolioRecepcion });

            // Status 0 is what the header insert below writes, so a second confirmation for the
            // same client is refused until that row changes status. For an unknown folio the
            // subquery yields NULL, nothing matches, the count is 0 and the request reaches the
            // NotFound check instead.
            if (existePendiente > 0)
                return BadRequest("Ya existe un pago parcial pendiente de confirmar para este cliente.");

            var pagoInfo = await db.QueryFirstOrDefaultAsync(
                @"SELECT p.FolioRecepcion, p.CODIGOCLIENTE, p.Banco, p.FechaPago, p.ComisionBancaria, p.JSON_Acuse,
                         MONTOPAGADO as MontoValidado,
                         c.NOMBRE as NombreCliente,
                         c.EMAIL as EmailCliente
                  FROM ECP_PagosRecibidos p
                  JOIN ECP_CLIENTES c ON c.CODIGOCLIENTE = p.CODIGOCLIENTE
                  WHERE p.FolioRecepcion = @folio",
                new { folio = req.FolioRecepcion });

            if (pagoInfo == null) return NotFound("Pago no encontrado.");

            // 1. Detectar abono anterior: facturas con PreKontrol = 1
            var facturasAbonoAnterior = new List<object>();
            // Values of a Dictionary<string, object> come back as JsonElement, so ResultadoPK is
            // serialized again before being read as AnalisisPagoApp.
            var acuseDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object>>((string)pagoInfo.JSON_Acuse.ToString());
            var desglose = new List<object>();

            // resultadoPKObj stays in scope after this if and is null when the key is missing; the
            // balance calculation further down relies on that.
            if (acuseDict.TryGetValue("ResultadoPK", out var resultadoPKObj) && resultadoPKObj != null)
            {
                var resultadoPKJson = JsonHelper.ToCamelCaseJsonString(resultadoPKObj);
                // Any exception in this block is swallowed. The endpoint then continues with
                // desglose empty and facturasAbonoAnterior holding whatever was assigned before
                // the exception, possibly still the empty list.
                try
                {
                    var app = System.Text.Json.JsonSerializer.Deserialize<AnalisisPagoApp>(resultadoPKJson,
                        new System.Text.Json.JsonSerializerOptions { PropertyNameCaseInsensitive = true });

                    // A null Facturas list yields no previously credited invoices.
                    var prekontrolFacturas = app?.Facturas?.Where(f => f.PreKontrol).ToList()
                                             ?? new List<FacturaMini>();

                    // The lowercase folio property is read back through dynamic in step 3.5, so
                    // the names must match.
                    facturasAbonoAnterior = prekontrolFacturas
                        .Select(i => (object)new { id = i.Id, doc = i.Doc, folio = i.Folio, monto = i.Monto })
                        .ToList();

                    bool existsAbonoAnterior = prekontrolFacturas.Any();

                    // The breakdown is built only when previously credited invoices exist;
                    // otherwise the manifest carries an empty desglose.
                    if (existsAbonoAnterior)
                    {
                        var folios = prekontrolFacturas
                            .Select(f => f.Folio?.ToString())
                            .Where(f => f != null)
                            .ToList();

                        // Dapper expands IN @folios into one parameter per folio string.
                        var detallesBD = await db.QueryAsync<DetalleFacturaPago>(
                            @"SELECT f.FolioFactura AS Folio, f.Cantidad AS Cantidad,
                                COALESCE(f.COSTOPROMEDIO, 0) AS PrecioUnitario,
                                p.Codigo AS Codigo, p.Nombre AS Descripcion
                             FROM ECP_FacturasPago f
                             LEFT JOIN ECP_Productos p ON f.CodProducto = p.Codigo
                             WHERE f.FolioRecepcion = @folio AND f.FolioFactura IN @folios",
                            new { folio = req.FolioRecepcion, folios });

                        // Unir datos de extracción IA con datos de la BD comercial
                        var detallesFiltrados = detallesBD
                            .Where(d => d.Folio != null && folios.Contains(d.Folio.ToString())).ToList();

                        // Fusionar con desglose completo de extracción (puede tener más items que la BD)
                        var detallesExtraccion = app?.Desglose ?? new List<DetalleFacturaPago>();
                        // Only merged rows whose folio belongs to an invoice without PreKontrol
                        // survive the filter below, so the previously credited invoices' own lines
                        // stay out of the manifest breakdown.
                        var desgloseMerged = MergeDesgloseConAbonoAnterior(detallesExtraccion, detallesFiltrados, app?.Facturas ?? new List<FacturaMini>());
                        // Solo los items del desglose que pertenecen a los nuevos folios se envían por separado
                        var folioSet = new HashSet<string>(
                            (app?.Facturas ?? new List<FacturaMini>())
                                .Where(f => f.PreKontrol == false && f.Folio != null)
                                .Select(f => f.Folio.ToString())!);
                        var detallesNorm = NormalizarFolios(desgloseMerged.Where(d => d.Folio != null && folioSet.Contains(d.Folio.ToString())).ToList());
                        int cobranzaMedios = ObtenerCobranzaMedios(app);
                        decimal totalG = detallesNorm.Sum(d => d.Cantidad.GetValueOrDefault() * d.PrecioUnitario.GetValueOrDefault());

                        // Each line becomes one manifest row, and only index 0 carries
                        // ImporteOriginalGrupo. With the example above, the first row gets 130 and
                        // the second null, while ImportePagoDocumento holds 100 and 30.
                        var desgloseNuevo = detallesNorm.Select((item, index) => {
                            decimal cantidad = item.Cantidad.GetValueOrDefault();
                            decimal precio = item.PrecioUnitario.GetValueOrDefault();
                            decimal importe = cantidad * precio;

                            return new
                            {
                                Documento = cobranzaMedios,
                                SaldoAFavor = 0,
                                ImportePago = 0,
                                ImporteOriginalGrupo = index == 0 ? totalG : (decimal?)null,
                                ImporteMoneda = 0,
                                MonedaDocumento = 99,
                                ImportePagoDocumento = importe,
                                FolioFactura = item.Folio,
                                Origen = "NORBEVIK",
                                CuentaProducto = item.Codigo
                            };
                        }).ToList();

                        desglose.AddRange(desgloseNuevo);
                    }
                }
                catch { }
            }

            decimal comisionBancaria = pagoInfo.ComisionBancaria ?? 0;
            decimal saldoFavorMonto = 0;
            // This second parse of ResultadoPK is outside the try block and skips the camel-case
            // conversion. appSaldo is null when the acknowledgement had no ResultadoPK.
            var appSaldo = resultadoPKObj != null ? System.Text.Json.JsonSerializer.Deserialize<AnalisisPagoApp>(System.Text.Json.JsonSerializer.Serialize(resultadoPKObj), new System.Text.Json.JsonSerializerOptions { PropertyNameCaseInsensitive = true }) : null;
            // A balance is derived only when there is no bank commission; otherwise the header
            // stores the commission with a balance of 0. The sources are tried in order: the
            // 999001 line, the net concepts, SaldoFavor in the acknowledgement, and finally
            // MontoDetectado or, when that is null, the breakdown sum. Each source is used only
            // while saldoFavorMonto is still 0.
            if (comisionBancaria <= 0 && appSaldo != null)
            {
                // Extraer saldo a favor del componente con código 999001
                if (appSaldo.Desglose != null)
                {
                    // The first breakdown line whose CuentaProducto or Codigo contains 999001
                    // supplies the balance as quantity × price.
                    var compSaldo = appSaldo.Desglose.FirstOrDefault(d =>
                        (d.CuentaProducto?.Contains("999001") == true) ||
                        (d.Codigo?.Contains("999001") == true));
                    if (compSaldo != null)
                        saldoFavorMonto = (compSaldo.Cantidad ?? 0) * (compSaldo.PrecioUnitario ?? 0);
                }

                // Sumar conceptos tipo Comision/IVA/Diferencia/Descuento del profile
                if (saldoFavorMonto == 0 && appSaldo.Conceptos != null)
                {
                    decimal conceptosSum = 0;
                    foreach (var c in appSaldo.Conceptos)
                    {
                        string tipoLower = (c.TipoConcepto ?? "").ToLower();
                        // Lowercase prefixes such as comisi and penalizaci match both accented and
                        // unaccented spellings. Example: commission 1 × 20, IVA 1 × 3.20 and
                        // discount 1 × 5 give 18.20.
                        if (tipoLower.Contains("comisi") || tipoLower.Contains("iva") || tipoLower.Contains("diferencia") || tipoLower.Contains("penalizaci"))
                            conceptosSum += (c.Cantidad ?? 0) * (c.PrecioUnitario ?? 0);
                        else if (tipoLower.Contains("descuento"))
                            conceptosSum -= (c.Cantidad ?? 0) * (c.PrecioUnitario ?? 0);
                    }
                    // A net zero or negative sum is discarded, and the next source is tried.
                    if (conceptosSum > 0) saldoFavorMonto = conceptosSum;
                }

                // SaldoFavor del JSON_Acuse
                if (saldoFavorMonto == 0)
                {
                    // The acknowledgement is parsed again so its SaldoFavor fields can be read,
                    // ResultadoPK first and then RespuestaIA when that value is a JSON element.
                    var acuseObj = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object>>((string)pagoInfo.JSON_Acuse.ToString());
                    if (acuseObj.TryGetValue("ResultadoPK", out var accppkObj) && accppkObj != null)
                    {
                        var accppkApp = System.Text.Json.JsonSerializer.Deserialize<AnalisisPagoApp>(
                            System.Text.Json.JsonSerializer.Serialize(accppkObj), new System.Text.Json.JsonSerializerOptions { PropertyNameCaseInsensitive = true });
                        if (accppkApp?.SaldoFavor != null && accppkApp.SaldoFavor > 0)
                            saldoFavorMonto = (decimal)accppkApp.SaldoFavor;
                    }
                    if (saldoFavorMonto == 0 && acuseObj.TryGetValue("RespuestaIA", out var accRespObj) && accRespObj is System.Text.Json.JsonElement accJsonEl)
                    {
                        var riJson = System.Text.Json.JsonSerializer.Deserialize<AnalisisPagoApp>(accJsonEl.GetRawText(),
                            new System.Text.Json.JsonSerializerOptions { PropertyNameCaseInsensitive = true });
                        if (riJson?.SaldoFavor != null && riJson.SaldoFavor > 0)
                            saldoFavorMonto = (decimal)riJson.SaldoFavor;
                    }
                }

                // Último fallback
                if (saldoFavorMonto == 0)
                    saldoFavorMonto = appSaldo?.MontoDetectado ?? appSaldo?.Desglose?.Sum(d => (d.Cantidad ?? 0) * (d.PrecioUnitario ?? 0)) ?? 0;
            }

            // 2. Insertar cabecera
            string idPagoParcial = await db.QuerySingleAsync<string>(
                @"INSERT INTO ECP_PagosParciales (FolioAnalisis, TipoComprobante, CodigoCliente, Banco, FechaRecepcion,
                      FechaPagoBanco, FechaVencimiento, ImporteBruto, ComisionBancaria, SaldoFavor, MontoValidado,
                      SolicitanteNombre, ProveedorReferencia, FolioRecepcion, MotivoDiferencia,
                      Status, Notificado, Contabilizado)
                  VALUES (@folio, 'PAGO_PARCIAL', @CODIGOCLIENTE, @Banco, GETDATE(),
                      @FechaPago, DATEADD(day, 7, @FechaPago), 0, @comisionBancaria, @saldoFavorMonto, 0,
                      @currentUser, 'ECP-PARCIAL', @folio, 'Diferencia a aplicar',
                      0, 0, 0);
                SELECT CAST(SCOPE_IDENTITY() as nvarchar)",
                new {
                    folio = req.FolioRecepcion,
                    pagoInfo.CODIGOCLIENTE,
                    pagoInfo.Banco,
                    pagoInfo.FechaPago,
                    comisionBancaria,
                    saldoFavorMonto,
                    currentUser
                });

            // 3. Guardar documento aplicado (total restante)
            decimal montoDocumento = appSaldo?.MontoDetectado ?? appSaldo?.Desglose?.Sum(d => (d.Cantidad ?? 0) * (d.PrecioUnitario ?? 0)) ?? 0;
            // idPagoParcial is the header's SCOPE_IDENTITY returned as text, and it fills both
            // FolioAplicacion and FolioAnalisis. The header it refers to has zero ImporteBruto and
            // MontoValidado and a due date seven days after FechaPago. The document amount follows
            // the same MontoDetectado-or-breakdown-sum rule as the last balance fallback, but
            // applies regardless of commission, and is 0 when ResultadoPK was absent.
            await db.ExecuteAsync(
                @"INSERT INTO ECP_PagosParciales_Docs (FolioAplicacion, FolioAnalisis, Moneda, MontoOriginal, MontoBase, MontoAplicado, SaldoFavor, StatusPago)
                  VALUES (@idPagoParcial, @idPagoParcial, 1, @montoDoc, @montoDoc, @montoDoc, 0, 'Manual_Parcial')",
                new { idPagoParcial, montoDoc = montoDocumento });

            // 3.5 Re-asignar FolioRecepcionAplicada de las facturas de abono anterior hacia el nuevo PAGO_PARCIAL
            // Esto previene que la revisión IA posterior detecte las facturas como abono anterior
            if (facturasAbonoAnterior.Count > 0)
            {
                // Null folios are dropped; with none left, no update runs.
                var folios = facturasAbonoAnterior
                    .Select(f => ((dynamic)f).folio?.ToString())
                    .Where(f => f != null)
                    .ToList();

                if (folios.Any())
                {
                    // Only lines of this reception whose FolioFactura is among the previously
                    // credited folios change; all others keep their FolioRecepcionAplicada.
                    await db.ExecuteAsync(
                        @"UPDATE ECP_FacturasPago
                          SET FolioRecepcionAplicada = @idPagoParcial
                          WHERE FolioRecepcion = @folio AND FolioFactura IN @folios",
                        new { idPagoParcial, folio = req.FolioRecepcion, folios });
                }
            }

            // 4. Guardar manifiesto JSON
            var jsonManifest = System.Text.Json.JsonSerializer.Serialize(new
            {
                folioPago = req.FolioRecepcion,
                nuevasFacturas = req.NuevasFacturas,
                facturasAbonoAnterior = facturasAbonoAnterior,
                nuevoMonto = req.NuevoMonto,
                desglose = desglose
            });
            // The manifest stores the request's NuevasFacturas and NuevoMonto unchanged alongside
            // the computed lists.
            await db.ExecuteAsync(
                @"INSERT INTO ECP_PagosParciales_Manifest (FolioAnalisis, JSON_Acuse) VALUES (@idPagoParcial, @jsonManifest)",
                new { idPagoParcial, jsonManifest });

            // 5. Actualizar ECP_PagosRecibidos → PAGO_PARCIAL
            await db.ExecuteAsync(
                @"UPDATE ECP_PagosRecibidos
                  SET TipoComprobante = 'PAGO_PARCIAL',
                      MontoValidado = @nuevoMonto,
                      EstatusFinanzas = 'Parcial_Notificado',
                      UltimaActualizacion = GETDATE()
                  WHERE FolioRecepcion = @folio",
                new { folio = req.FolioRecepcion, nuevoMonto = req.NuevoMonto });

            // By this point the reception's MontoValidado has been overwritten with
            // req.NuevoMonto. The response exposes only the new header id.
            return Ok(new { FolioParcial = idPagoParcial });
        }
    }
}
