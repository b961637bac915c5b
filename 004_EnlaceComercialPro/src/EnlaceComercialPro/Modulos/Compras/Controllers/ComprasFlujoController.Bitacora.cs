/*
 * Every helper here catches and logs its own exceptions, so audit, status or import failures never
 * change what the caller returns. The audit writer caps each value at a fixed length and calls a
 * stored procedure on its own connection. The invoice importer runs on the caller's connection. It
 * checks the uppercased UUID, inserts the header to get its id, and then inserts each line item
 * against that id. The rescheduling endpoint runs the core operation first, then gathers the
 * document id, an optional message and the order id to log the outcome, and returns the core
 * result unchanged.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared.DTOS.Compras;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// Caps the agent at 60 characters, the IP at 45, the detail at 255 and the action at 50
        /// before the call. For example, a 70-character user name is sent as its first 60
        /// characters.
        /// </summary>
        private async Task BitacoraAccionAsync(string detalle, string accion, long? ocId, long? documentId, decimal? monto, bool ok)
        {
            try
            {
                var agente = (User?.Identity?.Name ?? "").Trim(); if (agente.Length > 60) agente = agente.Substring(0, 60);
                // Any exception while getting the client IP is discarded, leaving ip null so the
                // entry is still written.
                string? ip = null; try { ip = HttpContext.GetClientIp(); } catch { }
                if (ip != null && ip.Length > 45) ip = ip.Substring(0, 45);
                // Blank detail is sent as null, not as an empty string. Trimming happens before
                // the 255 cap, so surrounding spaces do not use up length.
                string? detalleFinal = string.IsNullOrWhiteSpace(detalle) ? null : detalle.Trim();
                if (detalleFinal != null && detalleFinal.Length > 255) detalleFinal = detalleFinal.Substring(0, 255);
                // The action is only capped here; unlike the detail, it is neither trimmed nor
                // blank-checked.
                if (accion.Length > 50) accion = accion.Substring(0, 50);

                using var cn = new SqlConnection(_connectionString);
                // Missing ids are sent as 0 through GetValueOrDefault. The amount is rounded to
                // two decimals, so 1234.567 becomes 1234.57. ValorNuevo only ever carries "OK" or
                // "ERROR", and EmpresaId is always 0.
                await cn.ExecuteAsync(
                    "dbo.sp_Agente_BitacoraExecute",
                    new
                    {
                        ModuloFuncional = "COMPRAS",
                        AgenteNombre = agente,
                        Accion = accion,
                        RegistroId = ocId.GetValueOrDefault(),
                        CampoRelacionado = documentId.GetValueOrDefault(),
                        ValorAnterior = monto.HasValue ? (decimal?)Math.Round(monto.Value, 2) : null,
                        ValorNuevo = ok ? "OK" : "ERROR",
                        Detalle = detalleFinal,
                        Ip = ip,
                        EmpresaId = 0
                    },
                    commandType: System.Data.CommandType.StoredProcedure);
            }
            catch (Exception ex) { _logger.LogError(ex, ComprasMsgs.CF_BitacoraAccionFallo, accion); }
        }

        /// <summary>
        /// Reflejo LOCAL del estatus del documento. Best-effort: nunca rompe la respuesta.
        /// </summary>
        private async Task ReflejarEstatusAsync(long docId, string origen)
        {
            // Ids of zero or below skip the database and the log entirely.
            if (docId <= 0) return;
            try
            {
                using var cn = new SqlConnection(_connectionString);
                // With no authenticated identity, the user is sent as an empty string.
                await cn.ExecuteAsync(SDKSexyQueries.POPF_ReflejarEstatus,
                    new { ID = (int)docId, USUARIO = User?.Identity?.Name ?? "", ORIGEN = origen });
            }
            catch (Exception ex) { _logger.LogError(ex, ComprasMsgs.CF_ReflejarEstatusFallo, docId, origen); }
        }

        /// <summary>
        /// Registra un CFDI recibido y sus conceptos; si el UUID ya existe no hace nada.
        /// </summary>
        private async Task ImportarCfdiAsync(SqlConnection db, CfdiRecibido cfdi)
        {
            // A null or blank UUID makes the import a silent no-op with nothing logged.
            if (string.IsNullOrWhiteSpace(cfdi.Uuid)) return;
            var abrir = db.State == System.Data.ConnectionState.Closed;
            try
            {
                // The existence check uses the uppercase UUID, the same form the insert below
                // stores, so input casing alone cannot create a second copy.
                if (await db.ExecuteScalarAsync<bool>(SDKSexyQueries.CFDI_ExisteUuid, new { UUID = cfdi.Uuid.ToUpper() })) return;

                if (abrir) await db.OpenAsync();
                using var tx = db.BeginTransaction();

                // The scalar read here is the new header id, and every line item below is tied to
                // it. The XML file name uses the lowercase UUID. IVAReconst is 1 only when Iva8 is
                // non-zero.
                var docSatId = await db.ExecuteScalarAsync<long>(SDKSexyQueries.CFDI_InsertarDocSat,
                    new
                    {
                        UUID = cfdi.Uuid.ToUpper(),
                        RFCEmisor = cfdi.RfcEmisor,
                        RFCReceptor = cfdi.RfcReceptor,
                        RFCPAC = cfdi.RfcPac,
                        XMLFile = cfdi.Uuid.ToLower() + ComprasMsgs.CF_ExtensionXml,
                        RazonSocial = cfdi.RazonSocial,
                        FechaE = cfdi.FechaEmision,
                        FechaC = cfdi.FechaCertificacion,
                        Total = cfdi.Total,
                        SubTotal = cfdi.SubTotal,
                        Descuento = cfdi.Descuento,
                        IVA0 = cfdi.Iva0,
                        IVA8 = cfdi.Iva8,
                        IVA16 = cfdi.Iva16,
                        IEPS = cfdi.Ieps,
                        IVARet = cfdi.IvaRetenido,
                        ISRRet = cfdi.IsrRetenido,
                        Version = cfdi.Version,
                        Serie = cfdi.Serie,
                        Folio = cfdi.Folio,
                        Moneda = cfdi.Moneda,
                        TipoCambio = cfdi.TipoCambio,
                        FormaPago = Denorm(_catFormaPago, cfdi.FormaPago),
                        MetodoPago = Denorm(_catMetodoPago, cfdi.MetodoPago),
                        CondPago = cfdi.CondicionesPago,
                        UsoCFDI = Denorm(_catUsoCFDI, cfdi.UsoCfdi),
                        RegFiscalRec = cfdi.RegimenFiscalReceptor,
                        DomFiscalRec = cfdi.DomicilioFiscalReceptor,
                        Exportacion = cfdi.Exportacion,
                        IVAReconst = cfdi.Iva8 != 0m ? 1 : 0
                    }, tx);

                // These commands share one transaction. If a line fails, the header and earlier
                // lines are rolled back, so a later import of the same UUID can try again.
                foreach (var concepto in cfdi.Conceptos)
                {
                    // DenormClaveAsync receives the raw key plus a lookup delegate that runs a
                    // query on this same connection.
                    var claveProdServ = await DenormClaveAsync(concepto.ClaveProdServ,
                        clave => db.QueryFirstOrDefaultAsync<string>(SDKSexyQueries.CFDI_ClaveProdServ, new { Clave = clave }, tx));
                    var claveUnidad = await DenormClaveAsync(concepto.ClaveUnidad,
                        clave => db.QueryFirstOrDefaultAsync<string>(SDKSexyQueries.CFDI_ClaveUnidad, new { Clave = clave }, tx));

                    await db.ExecuteAsync(SDKSexyQueries.CFDI_InsertarConcepto,
                        new
                        {
                            DocSATID = docSatId,
                            Cantidad = concepto.Cantidad,
                            Unidad = concepto.Unidad,
                            NoId = concepto.NoIdentificacion,
                            Desc = concepto.Descripcion,
                            ValorUnitario = concepto.ValorUnitario,
                            Importe = concepto.Importe,
                            Descuento = concepto.Descuento,
                            IVAPerc = concepto.IvaPorcentaje,
                            ClaveProdServ = claveProdServ,
                            ClaveUnidad = claveUnidad,
                            IVATras = concepto.IvaTrasladado,
                            IEPSTras = concepto.IepsTrasladado,
                            IVARet = concepto.IvaRetenido,
                            ISRRet = concepto.IsrRetenido,
                            IEPSRet = concepto.IepsRetenido,
                            ObjImp = concepto.ObjetoImp
                        }, tx);
                }
                tx.Commit();
            }
            catch (Exception ex) { _logger.LogError(ex, ComprasMsgs.CF_ImportarCfdiFallo, cfdi.Uuid); }
            finally { if (abrir) db.Close(); }
        }

        /// <summary>
        /// Reprogramar el pago: delega en ReprogramarPagoCore y registra el resultado en la bitacora.
        /// </summary>
        [HttpPost("reprogramar-pago")]
        public async Task<IActionResult> ReprogramarPago([FromBody] JsonElement body)
        {
            // The document id is read from the request body before the core operation runs.
            var documentId = JsonLong(body, new[] { ComprasMsgs.CF_CampoDocumentId });
            var result = await ReprogramarPagoCore(body);
            // Only the third element of the tuple from InfoResultado is used.
            var data = (JsonElement?)InfoResultado(result).Item3;
            // A message is taken only when data is a JSON object whose message field is a string.
            // In every other case it stays null.
            string? mensaje = data.HasValue && data.Value.ValueKind == JsonValueKind.Object
                && data.Value.TryGetProperty(ComprasMsgs.CF_CampoMensaje, out var campo) && campo.ValueKind == JsonValueKind.String
                ? campo.GetString()
                : null;
            // The order id is resolved after the core call, from the document id read earlier.
            var ocId = await ResolverOcAsync(documentId);
            // The detail is the fixed prefix followed by the message, or null when there is no
            // message.
            await BitacoraDeResultadoAsync(ComprasMsgs.CF_AccionReprogramarPago, result, ocId, documentId, null,
                mensaje != null ? ComprasMsgs.CF_DetalleReprogramarPago + mensaje : null);
            // The core result is returned as is, whatever happened during logging.
            return result;
        }
    }
}
