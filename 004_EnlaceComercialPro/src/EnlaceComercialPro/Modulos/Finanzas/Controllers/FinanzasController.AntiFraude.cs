/*
 * Loads a document, then its linked reference and analysis, cleans ten of their fields into one
 * dictionary under fixed key names, and writes that dictionary to the document's request twice:
 * first as reference tokens, then as anti-fraud tokens. All helper calls share one connection.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController
    {
        /// <summary>
        /// Persists the anti-fraud verdict of a document as tokens on its request.
        /// Returns <c>null</c> when the document does not exist or any step fails.
        /// </summary>
        private async Task<Dictionary<string, string>> PersistirVeredictoAntiFraudeAsync(long documentId)
        {
            var tokens = new Dictionary<string, string>();
            try
            {
                using var cn = new SqlConnection(_connectionString);

                dynamic documento = await CargarDocumentoAsync(cn, documentId);
                if (documento == null)
                    return null;

                // A non-numeric id throws here, and the catch turns that into null.
                long solicitudId = Convert.ToInt64(documento.SolicitudId);
                long referenciaId = Convert.ToInt64(documento.ReferenciaId);
                long analisisId = Convert.ToInt64(documento.AnalisisId);

                dynamic referencia = await CargarReferenciaAsync(cn, referenciaId);
                dynamic analisis = await CargarAnalisisAsync(cn, analisisId);

                // A missing reference or analysis yields null through ?., which becomes "" before
                // cleaning, so all ten keys are always present. A non-string field value fails the
                // cast and ends in the catch.
                tokens["Reference"] = LimpiarToken((string)(referencia?.Codigo) ?? "");
                tokens["Document"] = LimpiarToken((string)(analisis?.Codigo) ?? "");
                tokens["Outcome"] = LimpiarToken((string)(analisis?.Resultado) ?? "");
                tokens["Score"] = LimpiarToken((string)(analisis?.Puntaje) ?? "");
                tokens["Summary"] = LimpiarToken((string)(analisis?.Resumen) ?? "");
                tokens["Errors"] = LimpiarToken((string)(analisis?.Errores) ?? "");
                tokens["Warnings"] = LimpiarToken((string)(analisis?.Advertencias) ?? "");
                tokens["Infos"] = LimpiarToken((string)(analisis?.Informativos) ?? "");
                tokens["TimeSignedUtc"] = LimpiarToken((string)(analisis?.FechaFirmaUtc) ?? "");
                tokens["Version"] = LimpiarToken((string)(analisis?.Version) ?? "");

                await AgregarTokensReferenciaAsync(cn, solicitudId, tokens);

                // Receives the same dictionary already passed to the reference step, plus the
                // cleaning function as a delegate.
                await ActualizarTokensAntiFraudeAsync(
                    cn,
                    solicitudId,
                    (long)Convert.ToInt64(documento.ReferenciaId),
                    tokens,
                    s => LimpiarToken(s));

                return tokens;
            }
            catch
            {
                // Every exception ends here, so callers get null both for a missing document and
                // for a failure.
                return null;
            }
        }
    }
}
