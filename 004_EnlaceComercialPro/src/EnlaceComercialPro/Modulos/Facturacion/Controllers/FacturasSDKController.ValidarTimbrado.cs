/*
 * Checks an invoice header before stamping and reports the first rule it breaks. The helper opens
 * one connection, reads the header through ObtenerEncabezadoDocAsync, then runs its checks in a
 * fixed order. Document types stamped with a relation take a short path: not stamped, has lines,
 * has related documents. Invoices go through type, stamp state, lines and total, payment method
 * and form, generic RFC use, currency and rate, and receiver regime against _usoCfdiPorRegimen or
 * _usoCfdiGenericosOK. Callers get null when stamping may proceed, otherwise an anonymous object
 * with success=false, a message and a codigo, sometimes with extra fields.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        // =============================================
        // VALIDACIONES CRÍTICAS DE NEGOCIO (HELPERS)
        // =============================================

        /// <summary>
        /// Valida que el documento pueda timbrarse. Devuelve null si está en orden;
        /// en caso contrario un objeto con success=false, el mensaje y el código de error.
        /// </summary>
        private async Task<object?> ValidarDocumentoParaTimbrarAsync(long docId)
        {
            try
            {
                // The using declaration disposes the connection when the method exits, including
                // every early return and the catch path.
                using var conn = EnlaceComercialPro.Data.DbConnectionFactory.Crear(_connectionString);

                // A null header ends the check at once, so every later read can assume doc exists.
                dynamic? doc = await ObtenerEncabezadoDocAsync(conn, docId, (int)TipoDoc.Factura);
                if (doc == null)
                    return new { success = false, message = $"Factura {docId} no encontrada en Doc.Encabezado." };

                // RFC and use are trimmed and upper-cased so the comparisons below with literal
                // codes ignore case and stray spaces; the regime is trimmed later, only where it
                // is parsed.
                string rfcReceptor = ((string)(doc.ReceptorRfc ?? "")).Trim().ToUpperInvariant();
                string usoCfdi = ((string)(doc.UsoCfdi ?? "")).Trim().ToUpperInvariant();
                string regimenReceptor = (string)(doc.RegimenFiscal ?? "");
                string nombreReceptor = (string)(doc.ReceptorNombre ?? "");

                // Documentos distintos de factura que se timbran con relación a otro documento
                if (doc.TipoDocID != null
                    && Convert.ToInt32(doc.TipoDocID) != (int)TipoDoc.Factura
                    && await EsTipoDocConRelacionAsync(conn, Convert.ToInt32(doc.TipoDocID)))
                {
                    // Either a UUID or a stamp date counts as already stamped, so a half-written
                    // stamp is rejected too.
                    if (doc.UUID != null || doc.FechaTimbrado != null)
                        return new { success = false, message = "El documento ya fue timbrado.", codigo = "YA_TIMBRADO" };

                    if (Convert.ToInt32(doc.TotalPartidas ?? 0) <= 0)
                        return new { success = false, message = "El documento no tiene partidas.", codigo = "SIN_PARTIDAS" };

                    // The relation type passed to ContarDocumentosRelacionadosAsync is fixed here;
                    // a count of zero or less blocks stamping.
                    if (await ContarDocumentosRelacionadosAsync(conn, docId, 13) <= 0)
                        return new { success = false, message = "El documento no tiene documentos relacionados.", codigo = "SIN_RELACIONADOS" };

                    return null;
                }

                // Also catches a header with a null TipoDocID and any non-invoice type that did
                // not take the related-document path above.
                if (doc.TipoDocID == null || Convert.ToInt32(doc.TipoDocID) != (int)TipoDoc.Factura)
                    return new { success = false, message = "El documento no es una factura.", codigo = "TIPO_DOC_INVALIDO" };

                if (doc.UUID != null || doc.FechaTimbrado != null)
                    return new { success = false, message = "La factura ya fue timbrada.", codigo = "YA_TIMBRADO" };

                // A null line count or total reads as zero, so a header missing either value is
                // rejected as having no lines.
                if (Convert.ToInt32(doc.TotalPartidas ?? 0) <= 0 || Convert.ToDecimal(doc.Total ?? 0m) <= 0m)
                    return new { success = false, message = "La factura no tiene partidas o su total es cero.", codigo = "SIN_PARTIDAS" };

                // Método y forma de pago
                string metodoPago = ((string)(doc.MetodoPago ?? "")).Trim().ToUpperInvariant();
                string formaPago = ((string)(doc.FormaPago ?? "")).Trim();

                // PPD is checked before PUE, and the method is only tested for validity after
                // both, so an empty or unknown method falls through to METODO_PAGO_INVALIDO.
                if (metodoPago == "PPD" && formaPago != "99")
                    return new { success = false, message = "Factura con método de pago 'PPD' requiere forma de pago '99' (por definir).", codigo = "FORMA_PAGO_PPD" };

                if (metodoPago == "PUE")
                {
                    // For PUE, both an empty form and the placeholder form '99' are refused; any
                    // other non-empty form passes.
                    if (formaPago == "99" || formaPago.Length == 0)
                        return new { success = false, message = "Factura con método de pago 'PUE' requiere una forma de pago definida.", codigo = "FORMA_PAGO_PUE" };
                }

                if (metodoPago != "PUE" && metodoPago != "PPD")
                    return new { success = false, message = "Método de pago inválido; debe ser 'PUE' o 'PPD'.", codigo = "METODO_PAGO_INVALIDO" };

                // RFC genérico: solo admite uso 'SIN EFECTOS FISCALES'
                if (rfcReceptor == "XAXX010101000" || rfcReceptor == "XEXX010101000")
                {
                    // This runs before the empty-use check, so a generic RFC with no use gets
                    // USO_CFDI_RFC_GENERICO rather than USO_CFDI_VACIO.
                    if (usoCfdi != "S01")
                        return new { success = false, message = string.Concat("El RFC genérico ", rfcReceptor, " solo admite el uso CFDI 'SIN EFECTOS FISCALES' (S01)."), codigo = "USO_CFDI_RFC_GENERICO" };
                }

                // Moneda y tipo de cambio
                long monedaId = (long)(doc.MonedaID != null ? Convert.ToInt64(doc.MonedaID) : 3);
                // A missing currency defaults to 3 and a missing rate to 1. Currency 3 must carry
                // exactly 1, so 3 with 17.5 fails. Any other currency needs a rate above 1, so
                // 0.95 or 1.0 fails.
                decimal tipoCambio = (decimal)(doc.TipoCambio != null ? Convert.ToDecimal(doc.TipoCambio) : 1m);

                if (monedaId == 3L && tipoCambio != 1m)
                    return new { success = false, message = "Factura en moneda nacional con tipo de cambio distinto de 1.", codigo = "TIPO_CAMBIO_MXN" };

                if (monedaId != 3L && tipoCambio <= 1m)
                    return new { success = false, message = "Factura en moneda extranjera sin tipo de cambio válido.", codigo = "TIPO_CAMBIO_EXTRANJERA" };

                // Uso CFDI y régimen fiscal del receptor
                if (string.IsNullOrWhiteSpace(usoCfdi))
                    return new { success = false, message = "La factura no tiene uso CFDI capturado.", codigo = "USO_CFDI_VACIO" };

                // Only the first generic RFC is tied to regime 616, and only when a regime is
                // present; an empty regime is left to the next check.
                if (rfcReceptor == "XAXX010101000" && !string.IsNullOrWhiteSpace(regimenReceptor) && !regimenReceptor.TrimStart().StartsWith("616"))
                    return new { success = false, message = "El RFC de público en general requiere el régimen fiscal 616 (Sin obligaciones fiscales).", codigo = "REGIMEN_RFC_GENERICO" };

                if (string.IsNullOrWhiteSpace(regimenReceptor))
                {
                    // The suggested regime may be null, in which case the message ends after the
                    // missing-regime sentence.
                    string? regimenSugerido = InferirRegimenPorRfc(rfcReceptor);
                    return new
                    {
                        success = false,
                        message = $"El cliente {nombreReceptor} (RFC {rfcReceptor}) no tiene régimen fiscal capturado en su alta." +
                            (regimenSugerido != null ? string.Concat(" Régimen sugerido: ", regimenSugerido, ".") : ""),
                        codigo = "REGIMEN_VACIO",
                        rfc = rfcReceptor,
                        cliente = nombreReceptor,
                        usoCfdiActual = usoCfdi,
                        regimenSugerido
                    };
                }

                string regimenCode = (regimenReceptor ?? string.Empty).Trim();
                // A regime stored with a description, such as "601 - General de Ley", is reduced
                // to its leading three digits. Text with no leading digits is used whole as the
                // lookup key.
                var coincidencia = System.Text.RegularExpressions.Regex.Match(regimenCode, @"^(\d{3})");
                if (coincidencia.Success)
                    regimenCode = coincidencia.Groups[1].Value;

                bool usoValido;
                HashSet<string>? usosValidos = null;
                // Regimes found in _usoCfdiPorRegimen use their own set of allowed uses; any other
                // regime code falls back to _usoCfdiGenericosOK.
                if (_usoCfdiPorRegimen.TryGetValue(regimenCode, out var usosRegimen))
                {
                    usoValido = usosRegimen.Contains(usoCfdi);
                    usosValidos = usosRegimen;
                }
                else
                {
                    usoValido = _usoCfdiGenericosOK.Contains(usoCfdi);
                    usosValidos = _usoCfdiGenericosOK;
                }

                if (!usoValido)
                {
                    // The message lists at most five allowed uses, while alternativasValidas
                    // returns the full set.
                    return new
                    {
                        success = false,
                        message = $"El uso CFDI '{usoCfdi}' no es compatible con el régimen fiscal '{regimenReceptor}' del cliente {nombreReceptor}. " +
                            $"Usos válidos: {string.Join(", ", usosValidos.Take(5))}. " +
                            "Seleccionar un uso CFDI válido para ese régimen.",
                        codigo = "USO_CFDI_INCOMPATIBLE",
                        usoCfdi,
                        regimen = regimenReceptor,
                        regimenCode,
                        alternativasValidas = usosValidos.ToArray()
                    };
                }

                return null;
            }
            catch (Exception ex)
            {
                // Any failure, including a dynamic member or conversion error on the header, is
                // logged with the DocID and turned into ERROR_INTERNO, so the method never throws
                // to its caller.
                _logger.LogError(ex, "[ValidarDocumentoParaTimbrarAsync] Error al validar DocID={DocID}", docId);
                return new { success = false, message = "Error interno al validar la factura.", codigo = "ERROR_INTERNO" };
            }
        }
    }
}
