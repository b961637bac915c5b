using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Facturacion;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        #region Clonar Factura

        /// <summary>
        /// Completes a cloned invoice in its own connection and transaction: header fields,
        /// docDocumentCFD fiscal fields, per-line SAT rows and the owning company. An exception
        /// that escapes rolls everything back; the CFD update, the per-line SAT writes and the
        /// owner update only log and continue.
        /// </summary>
        private async Task CompletarClonConCamposExtra(
            long nuevoDocId,
            dynamic header,
            string currencyCode,
            dynamic? cfdRow,
            List<dynamic> partidasOriginales,
            bool tieneEngCurrency,
            HashSet<string> cfdCols,
            bool tieneItemCFDiSAT)
        {
            using var db2 = new SqlConnection(_connectionString);
            await db2.OpenAsync();
            using var tx2 = await db2.BeginTransactionAsync();
            try
            {
                // Only header fields that are non-null in the source are written; column names are
                // fixed literals and all values are parameters.
                var headerUpdates = new List<string>();
                var upParams = new DynamicParameters();
                upParams.Add("id", nuevoDocId);

                if (header.SalesRepContactID != null)
                {
                    headerUpdates.Add("SalesRepContactID = @vend");
                    upParams.Add("vend", Convert.ToInt64(header.SalesRepContactID));
                }
                if (header.DepotID != null)
                {
                    headerUpdates.Add("DepotID = @alm");
                    upParams.Add("alm", Convert.ToInt64(header.DepotID));
                }
                if (header.CurrencyID != null)
                {
                    headerUpdates.Add("CurrencyID = @cur");
                    upParams.Add("cur", Convert.ToInt64(header.CurrencyID));
                }
                if (header.Rate != null)
                {
                    headerUpdates.Add("Rate = @rate");
                    // Rate and CommercialRate always receive the same value.
                    headerUpdates.Add("CommercialRate = @rate");
                    upParams.Add("rate", Convert.ToDecimal(header.Rate));
                }
                if (header.DiscountGlobalPerc != null)
                {
                    headerUpdates.Add("DiscountGlobalPerc = @dgp");
                    upParams.Add("dgp", Convert.ToDecimal(header.DiscountGlobalPerc));
                }
                // Empty or null comments leave whatever the clone already holds.
                if (!string.IsNullOrEmpty((string?)header.Comments))
                {
                    headerUpdates.Add("Comments = @cmts");
                    upParams.Add("cmts", (string)header.Comments);
                }

                // With no header changes no UPDATE is sent.
                if (headerUpdates.Count > 0)
                {
                    var sqlUpd = "UPDATE docDocument SET " + string.Join(", ", headerUpdates) + " WHERE DocumentID = @id";
                    await db2.ExecuteAsync(sqlUpd, upParams, tx2);
                }

                // ═══ Campos fiscales de docDocumentCFD (Metodo/Forma/Uso/etc) ═══
                // El SDK no propaga CFD a la nueva factura — Metodo/Forma/Uso quedaban vacios.
                // El diag /debug-clon-factura mostro que el GET /documents.svc/{id} tambien
                // devuelve estos campos vacios, asi que la fuente de verdad es la BD.
                long clienteIdClon = Convert.ToInt64(header.BusinessEntityID);

                // 1) Leer el receptor (orgCustomer) y su RFC (orgBusinessEntity)
                var cust = await db2.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT cust.MetodoPago, cust.FormaPago, cust.ReceptorUsoCFDI,
                           be.BusinessEntityKey AS RfcCliente
                    FROM orgCustomer cust WITH(NOLOCK)
                    LEFT JOIN orgBusinessEntity be WITH(NOLOCK) ON be.BusinessEntityID = cust.BusinessEntityID
                    WHERE cust.BusinessEntityID = @cli", new { cli = clienteIdClon }, tx2);

                // Customer values take priority. A missing customer row, a NULL column or a
                // non-string value gives "", which lets the cfdRow values and the defaults below
                // apply.
                string cfdMetodoPago = cust?.MetodoPago as string ?? "";
                string cfdFormaPago  = cust?.FormaPago as string ?? "";
                string cfdUsoCfdi    = cust?.ReceptorUsoCFDI as string ?? "";
                string cfdRfcReceptor= cust?.RfcCliente as string ?? "";
                string cfdRegimen    = "";
                // Starting values that a matching non-null key in cfdRow replaces.
                string cfdExportacion= "01";
                string cfdLugarExp   = "";
                string cfdAnexo20    = "4.0";

                // 2) Valores del cfdRow (completan lo que el cliente no trae)
                if (cfdRow != null)
                {
                    var cfdD = (IDictionary<string, object>)cfdRow;
                    if (string.IsNullOrEmpty(cfdMetodoPago) && cfdD.TryGetValue("MetodoPago", out var v) && v != null) cfdMetodoPago = v.ToString();
                    if (string.IsNullOrEmpty(cfdFormaPago) && cfdD.TryGetValue("FormaPago", out var f) && f != null) cfdFormaPago = f.ToString();
                    if (string.IsNullOrEmpty(cfdUsoCfdi) && cfdD.TryGetValue("ReceptorUsoCFDI", out var u) && u != null) cfdUsoCfdi = u.ToString();
                    if (string.IsNullOrEmpty(cfdUsoCfdi) && cfdD.TryGetValue("UsoCFDI", out var u2) && u2 != null) cfdUsoCfdi = u2.ToString();
                    if (cfdD.TryGetValue("RegimenFiscalReceptor", out var r) && r != null) cfdRegimen = r.ToString();
                    if (cfdD.TryGetValue("Exportacion", out var ex) && ex != null) cfdExportacion = ex.ToString();
                    if (cfdD.TryGetValue("LugarExpedicion", out var le) && le != null) cfdLugarExp = le.ToString();
                    if (cfdD.TryGetValue("Anexo20Ver", out var a20) && a20 != null) cfdAnexo20 = a20.ToString();
                }

                // 3) Defaults si sigue vacio — CFDI 4.0 exige estos campos
                if (string.IsNullOrEmpty(cfdMetodoPago)) cfdMetodoPago = "PPD";
                if (string.IsNullOrEmpty(cfdFormaPago)) cfdFormaPago = "99";
                if (string.IsNullOrEmpty(cfdUsoCfdi))
                {
                    // RFC generico publico => S01; otro => G03
                    bool esPublico = string.Equals(cfdRfcReceptor, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                                  || string.Equals(cfdRfcReceptor, "XEXX010101000", StringComparison.OrdinalIgnoreCase);
                    cfdUsoCfdi = esPublico ? "S01" : "G03";
                }
                // For any other RFC the regimen stays empty, and the RegimenFiscalReceptor column
                // is then left out of both the INSERT and the UPDATE.
                if (string.IsNullOrEmpty(cfdRegimen))
                {
                    // Para RFC generico publico, regimen 616
                    if (string.Equals(cfdRfcReceptor, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                     || string.Equals(cfdRfcReceptor, "XEXX010101000", StringComparison.OrdinalIgnoreCase))
                        cfdRegimen = "616";
                }
                // cfdRow can supply an empty Anexo20Ver, so the default is applied again.
                if (string.IsNullOrEmpty(cfdAnexo20)) cfdAnexo20 = "4.0";

                // 4) Verificar si ya existe fila en docDocumentCFD — si no, INSERT
                var existeCfd = await db2.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM docDocumentCFD WHERE DocumentID = @id",
                    new { id = nuevoDocId }, tx2);

                // A new row gets FinancialOperationID 0 and TipoComprobanteID 1 as literals; only
                // the optional columns that exist in cfdCols are added.
                if (existeCfd == 0)
                {
                    var insCols = new List<string> { "DocumentID", "FinancialOperationID", "RFC", "MetodoPago", "FormaPago", "Anexo20Ver", "TipoComprobanteID" };
                    var insVals = new List<string> { "@id", "0", "@rfc", "@mp", "@fp", "@a20", "1" };
                    var pIns = new DynamicParameters();
                    pIns.Add("id", nuevoDocId);
                    pIns.Add("rfc", cfdRfcReceptor);
                    pIns.Add("mp", cfdMetodoPago);
                    pIns.Add("fp", cfdFormaPago);
                    pIns.Add("a20", cfdAnexo20);

                    // Only one usage column is written, with ReceptorUsoCFDI preferred; both
                    // branches bind the same @uso parameter.
                    if (cfdCols.Contains("ReceptorUsoCFDI"))
                    {
                        insCols.Add("ReceptorUsoCFDI"); insVals.Add("@uso");
                        pIns.Add("uso", cfdUsoCfdi);
                    }
                    else if (cfdCols.Contains("UsoCFDI"))
                    {
                        insCols.Add("UsoCFDI"); insVals.Add("@uso");
                        pIns.Add("uso", cfdUsoCfdi);
                    }
                    // An empty regimen is omitted so the column keeps its database default.
                    if (cfdCols.Contains("RegimenFiscalReceptor") && !string.IsNullOrEmpty(cfdRegimen))
                    {
                        insCols.Add("RegimenFiscalReceptor"); insVals.Add("@reg");
                        pIns.Add("reg", cfdRegimen);
                    }
                    if (cfdCols.Contains("Exportacion"))
                    {
                        insCols.Add("Exportacion"); insVals.Add("@exp");
                        pIns.Add("exp", cfdExportacion);
                    }
                    // An empty LugarExpedicion is omitted for the same reason.
                    if (!string.IsNullOrEmpty(cfdLugarExp) && cfdCols.Contains("LugarExpedicion"))
                    {
                        insCols.Add("LugarExpedicion"); insVals.Add("@lug");
                        pIns.Add("lug", cfdLugarExp);
                    }

                    var sqlIns = $"INSERT INTO docDocumentCFD ({string.Join(", ", insCols)}) VALUES ({string.Join(", ", insVals)})";
                    try
                    {
                        await db2.ExecuteAsync(sqlIns, pIns, tx2);
                        _logger.LogInformation("INSERT docDocumentCFD creado para clon doc {Id} (cliente {Cli}, MP={MP}, FP={FP}, Uso={Uso}, Reg={Reg})",
                            nuevoDocId, clienteIdClon, cfdMetodoPago, cfdFormaPago, cfdUsoCfdi, cfdRegimen);
                    }
                    catch (Exception insEx)
                    {
                        // Rethrowing reaches the outer catch, which rolls back the header UPDATE
                        // as well, so the clone keeps only what the SDK created.
                        _logger.LogError(insEx, "INSERT docDocumentCFD fallo clon doc {Id}: {Err}. SQL: {Sql}", nuevoDocId, insEx.Message, sqlIns);
                        throw;
                    }
                }
                else
                {
                    // Ya existe la fila (SDK la creo) — completar los campos criticos vacios
                    var cfdUpdates = new List<string>();
                    var uc = new DynamicParameters();
                    uc.Add("id", nuevoDocId);

                    // COALESCE(NULLIF(col,''), @p) only fills a column that is NULL or empty, so
                    // values the SDK already wrote are kept. A MetodoPago of 'PUE' stays; an empty
                    // one becomes the value computed above, e.g. 'PPD'.
                    cfdUpdates.Add("RFC = COALESCE(NULLIF(RFC,''), @rfc)");
                    uc.Add("rfc", cfdRfcReceptor);
                    cfdUpdates.Add("MetodoPago = COALESCE(NULLIF(MetodoPago,''), @mp)");
                    uc.Add("mp", cfdMetodoPago);
                    cfdUpdates.Add("FormaPago = COALESCE(NULLIF(FormaPago,''), @fp)");
                    uc.Add("fp", cfdFormaPago);
                    cfdUpdates.Add("Anexo20Ver = COALESCE(NULLIF(Anexo20Ver,''), @a20)");
                    uc.Add("a20", cfdAnexo20);
                    if (cfdCols.Contains("ReceptorUsoCFDI"))
                    {
                        cfdUpdates.Add("ReceptorUsoCFDI = COALESCE(NULLIF(ReceptorUsoCFDI,''), @uso)");
                        uc.Add("uso", cfdUsoCfdi);
                    }
                    else if (cfdCols.Contains("UsoCFDI"))
                    {
                        cfdUpdates.Add("UsoCFDI = COALESCE(NULLIF(UsoCFDI,''), @uso)");
                        uc.Add("uso", cfdUsoCfdi);
                    }
                    if (cfdCols.Contains("RegimenFiscalReceptor") && !string.IsNullOrEmpty(cfdRegimen))
                    {
                        cfdUpdates.Add("RegimenFiscalReceptor = COALESCE(NULLIF(RegimenFiscalReceptor,''), @reg)");
                        uc.Add("reg", cfdRegimen);
                    }
                    if (cfdCols.Contains("Exportacion"))
                    {
                        cfdUpdates.Add("Exportacion = COALESCE(NULLIF(Exportacion,''), @exp)");
                        uc.Add("exp", cfdExportacion);
                    }
                    if (!string.IsNullOrEmpty(cfdLugarExp) && cfdCols.Contains("LugarExpedicion"))
                    {
                        cfdUpdates.Add("LugarExpedicion = COALESCE(NULLIF(LugarExpedicion,''), @lug)");
                        uc.Add("lug", cfdLugarExp);
                    }

                    var sqlUpd = "UPDATE docDocumentCFD SET " + string.Join(", ", cfdUpdates) + " WHERE DocumentID = @id";
                    try
                    {
                        await db2.ExecuteAsync(sqlUpd, uc, tx2);
                    }
                    catch (Exception ex)
                    {
                        // Failure here is only logged; the method goes on and still commits the
                        // header and line changes.
                        _logger.LogWarning(ex, "UPDATE docDocumentCFD parcial fallo clon doc {Id}", nuevoDocId);
                    }
                }

                // Copiar SAT DocumentItemCFDiSAT (ClaveProdServ, ClaveUnidad, ProductID, etc.) por linea.
                if (tieneItemCFDiSAT && partidasOriginales.Count > 0)
                {
                    // Leer las partidas recien creadas por el SDK en orden
                    var nuevasPartidas = (await db2.QueryAsync<dynamic>(
                        "SELECT DocumentItemID, LineNumber FROM docDocumentItem WHERE DocumentID = @id ORDER BY LineNumber",
                        new { id = nuevoDocId }, tx2)).ToList();

                    // Lines are paired by position: the i-th new item (ordered by LineNumber) gets
                    // the SAT data of the i-th original line, so partidasOriginales must already
                    // be in line order. Surplus lines on either side are left without SAT data;
                    // with 3 new lines and 2 originals, the third gets none.
                    for (int i = 0; i < Math.Min(nuevasPartidas.Count, partidasOriginales.Count); i++)
                    {
                        var nuevaPartida = nuevasPartidas[i];
                        var origPartida  = partidasOriginales[i];
                        long itemId = Convert.ToInt64(nuevaPartida.DocumentItemID);

                        try
                        {
                            // Limpiar filas previas (el SDK podria haberlas creado con default)
                            await db2.ExecuteAsync(
                                "DELETE FROM docDocumentItemCFDiSAT WHERE ItemID = @itemId",
                                new { itemId }, tx2);

                            // Importe is quantity times unit price before discount, e.g. 2 ×
                            // 150.00 = 300.00, with Descuento stored separately. Null numeric
                            // fields become 0, and a null ObjetoImpuesto becomes "02".
                            await db2.ExecuteAsync(@"
                                IF NOT EXISTS (SELECT 1 FROM docDocumentItemCFDiSAT WHERE ItemID = @itemId)
                                BEGIN
                                    SET IDENTITY_INSERT docDocumentItemCFDiSAT ON;
                                    INSERT INTO docDocumentItemCFDiSAT
                                        (ItemID, Cantidad, Unidad, NoIdentificacion, Descripcion, ValorUnitario, Importe,
                                         IVAPerc, IEPSPerc, ProductID, ClaveProdServ, ClaveUnidad, Descuento, ObjetoImpuesto)
                                    VALUES
                                        (@itemId, @qty, @unidad, @clave, @desc, @price, @importe,
                                         @ivaPerc, @iepsPerc, @prodId, @claveProdServ, @claveUnidad, @descuento, @objImp);
                                    SET IDENTITY_INSERT docDocumentItemCFDiSAT OFF;
                                END
                                ELSE
                                BEGIN
                                    UPDATE docDocumentItemCFDiSAT
                                    SET Cantidad=@qty, Unidad=@unidad, NoIdentificacion=@clave, Descripcion=@desc,
                                        ValorUnitario=@price, Importe=@importe, IVAPerc=@ivaPerc, IEPSPerc=@iepsPerc,
                                        ProductID=@prodId, ClaveProdServ=@claveProdServ, ClaveUnidad=@claveUnidad,
                                        Descuento=@descuento, ObjetoImpuesto=@objImp
                                    WHERE ItemID=@itemId;
                                END",
                                new
                                {
                                    itemId,
                                    qty         = Convert.ToDecimal(origPartida.Quantity ?? 0),
                                    unidad      = (string?)origPartida.Unit ?? "",
                                    clave       = (string?)origPartida.ProductKey ?? "",
                                    desc        = (string?)origPartida.Description ?? "",
                                    price       = Convert.ToDecimal(origPartida.UnitPrice ?? 0),
                                    importe     = Convert.ToDecimal(origPartida.Quantity ?? 0) * Convert.ToDecimal(origPartida.UnitPrice ?? 0),
                                    ivaPerc     = Convert.ToDecimal(origPartida.IVAPerc ?? 0),
                                    iepsPerc    = Convert.ToDecimal(origPartida.IEPSPerc ?? 0),
                                    prodId      = Convert.ToInt64(origPartida.ProductID ?? 0L),
                                    claveProdServ = (string?)origPartida.ClaveProdServ ?? "",
                                    claveUnidad   = (string?)origPartida.ClaveUnidad ?? "",
                                    descuento     = Convert.ToDecimal(origPartida.Descuento ?? 0),
                                    objImp        = (string?)origPartida.ObjetoImpuesto ?? "02"
                                }, tx2);
                        }
                        catch (Exception ex)
                        {
                            // A failing line is logged and skipped; the remaining lines are still
                            // processed and the transaction is still committed.
                            _logger.LogWarning(ex, "INSERT docDocumentItemCFDiSAT fallo clon doc {Id} item {Item}", nuevoDocId, itemId);
                        }
                    }
                }

                // OwnedBusinessEntityID / DocRecipientID — el SDK los deja en 0/null y SQL Server
                // los ve como NOT NULL. Ponemos la empresa propia por default,
                // que es lo que el SDK pone cuando se crea desde UI normal.
                try
                {
                    // Runs only when OwnedBusinessEntityID is NULL or 0, so an owner that is
                    // already set is left alone. DocRecipientID is replaced only when it is NULL
                    // or 0.
                    await db2.ExecuteAsync(@"
                        UPDATE docDocument SET
                            OwnedBusinessEntityID = (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1),
                            DocRecipientID = COALESCE(NULLIF(DocRecipientID, 0), (SELECT TOP 1 BusinessEntityID FROM orgBusinessEntity WHERE IsOwned = 1))
                        WHERE DocumentID = @id
                          AND (OwnedBusinessEntityID IS NULL OR OwnedBusinessEntityID = 0)",
                        new { id = nuevoDocId }, tx2);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Fix OwnedBusinessEntityID fallo clon doc {Id}", nuevoDocId);
                }

                // Nothing written above is committed before this point.
                await tx2.CommitAsync();
                _logger.LogInformation("Clon doc {Id} completado con campos extra (cabecera + CFDI + partidas SAT + OwnedBE).", nuevoDocId);
            }
            catch
            {
                // Errors from the rollback itself are ignored so the original exception is the one
                // rethrown.
                try { await tx2.RollbackAsync(); } catch { }
                throw;
            }
        }
        #endregion

    }
}
