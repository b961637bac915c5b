/*
 * Reports a purchase document's suggested due date from its payment term, and records a CFDI UUID
 * on a document, optionally applying amounts parsed from the invoice XML. The first creates its
 * own connection and turns any failure into a 500 JSON reply. The second uses the caller's
 * connection and only logs failures in its link and XML steps.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>
    /// Calcula la fecha de vencimiento sugerida de un documento a partir de su término de pago.
    /// </summary>
    private async Task<IActionResult> ObtenerFechaVencimientoAsync(long docId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);

            if (!await DocumentoExisteAsync(db, docId))
                return NotFound(new { ok = false, error = "Documento no encontrado." });

            dynamic row = await ObtenerTerminoPagoDocumentoAsync(db, docId);
            if (row == null)
                return Ok(new { ok = false, error = "Sin información de término de pago." });

            // The suggested date falls back to this document date when the term query returns
            // none.
            string fechaDoc = (string)row.FechaDoc;
            string fechaSugerida = (string)row.FechaSugerida ?? fechaDoc;
            long termId = Convert.ToInt64(row.TermId ?? 0L);
            // A term 7 with no name is reported as "Término 7", and a missing term as "Sin
            // término".
            string termName = (string)row.TermName ?? (termId > 0 ? "Término " + termId.ToString() : "Sin término");
            int parcialidades = Convert.ToInt32(row.Parcialidades ?? 0);

            // tienePlazo is true only when a term exists and its date differs from the document
            // date.
            return Ok(new
            {
                ok = true,
                fechaDoc,
                fechaSugerida,
                termId,
                termName,
                fuente = (string)row.Fuente ?? "sin dato",
                parcialidades,
                tienePlazo = termId > 0 && fechaSugerida != fechaDoc
            });
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Error al calcular la fecha de vencimiento del documento {DocId}", docId);
            return StatusCode(500, new { ok = false, error = "Error interno." });
        }
    }

    /// <summary>
    /// Guarda el UUID del CFDI en el documento y en el CFD del proveedor y, si hay XML, ajusta importes y crea el documento CFD.
    /// </summary>
    private async Task SincronizarUuidYCfdiAsync(SqlConnection db, long facId, string uuid, long provIdCfd, string xmlBody)
    {
        // Returns without any update for a non-positive id or a blank UUID.
        if (facId <= 0 || string.IsNullOrWhiteSpace(uuid))
            return;

        // The UUID is uppercased for every write; zero affected rows only logs a warning.
        if (await ActualizarUuidDocumentoAsync(db, facId, uuid.ToUpper()) == 0)
            _logger.LogWarning("No se actualizó el UUID {Uuid} en el documento {FacId}", uuid, facId);

        if (provIdCfd > 0)
            await ActualizarUuidCfdProveedorAsync(db, provIdCfd, uuid.ToUpper());

        // A failed link is logged at debug level and does not stop the XML step.
        try
        {
            await VincularUuidDocumentoAsync(db, uuid.ToUpper(), facId);
        }
        catch (Exception ex)
        {
            _logger.LogDebug(ex, "No se pudo vincular el UUID {Uuid}", uuid);
        }

        if (string.IsNullOrWhiteSpace(xmlBody))
            return;

        // The steps run in order, so a failure skips the ones after it.
        try
        {
            var cfdi = ParseCfdi(xmlBody);
            await AjustarImportesCfdiAsync(db, facId, cfdi);
            await CuadrarTotalConCfdiAsync(db, facId, cfdi);
            await CrearDocDocumentCFD(db, facId, cfdi);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "No se pudieron aplicar los importes del CFDI al documento {FacId}", facId);
        }
    }
}
