/*
 * Merges integration credentials and accounting account codes from a request into a persistent
 * JSON settings file, then records the change in an audit table. The handler reads the existing
 * file, fills or creates one section per integration, writes the whole document back indented, and
 * then tries the audit insert. Only non-blank request fields overwrite stored values, so a partial
 * request keeps the other settings. A small helper masks a secret so that only its last six
 * characters show.
 */
using System;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Net.NetworkInformation;
using System.Management;
using System.ServiceProcess;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers
{
    public partial class ConfiguracionController : ControllerBase
    {
        /// <summary>
        /// MVC does not treat a method marked NonAction as an action, so the route and role
        /// attributes below do not expose it to requests while that attribute stays.
        /// </summary>
        [NonAction]
        [HttpPost("credenciales")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> GuardarCredenciales([FromBody] CredencialesRequest req)
        {
            // Any failure in reading, parsing or writing the file ends in the 500 response below.
            // The diagnostic log and the audit insert are the exceptions, because they catch their
            // own errors.
            try
            {
                var persistentPath = GetPersistentConfigPath();
                
                JsonObject root;
                if (System.IO.File.Exists(persistentPath))
                {
                    var json = await System.IO.File.ReadAllTextAsync(persistentPath);
                    // A file holding only the JSON literal null gives an empty object here.
                    // Invalid JSON, or a top-level array, throws and ends in the 500 response.
                    root = (JsonNode.Parse(json)?.AsObject()) ?? new JsonObject();
                }
                else
                {
                    root = new JsonObject();
                }

                // The section is created even when every field for it is blank, so saved files
                // always contain it. A blank or whitespace value never erases a stored one.
                if (root["WhatsApp"] == null) root["WhatsApp"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.WhatsAppToken)) root["WhatsApp"]!["Token"] = req.WhatsAppToken;
                if (!string.IsNullOrWhiteSpace(req.WhatsAppPhoneId)) root["WhatsApp"]!["PhoneNumberID"] = req.WhatsAppPhoneId;
                if (!string.IsNullOrWhiteSpace(req.WhatsAppVerifyToken)) root["WhatsApp"]!["VerifyToken"] = req.WhatsAppVerifyToken;

                if (root["Groq"] == null) root["Groq"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.GroqApiKey)) root["Groq"]!["ApiKey"] = req.GroqApiKey;
                if (!string.IsNullOrWhiteSpace(req.GroqModel)) root["Groq"]!["Model"] = req.GroqModel;

                if (root["Gemini"] == null) root["Gemini"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.GeminiApiKey)) root["Gemini"]!["ApiKey"] = req.GeminiApiKey;
                if (!string.IsNullOrWhiteSpace(req.GeminiModel)) root["Gemini"]!["Model"] = req.GeminiModel;
                if (!string.IsNullOrWhiteSpace(req.GeminiSystemPrompt)) root["Gemini"]!["SystemPrompt"] = req.GeminiSystemPrompt;

                if (root["Google"] == null) root["Google"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.GoogleEmail)) root["Google"]!["ServiceAccountEmail"] = req.GoogleEmail;
                if (!string.IsNullOrWhiteSpace(req.GooglePrivateKey)) root["Google"]!["PrivateKey"] = req.GooglePrivateKey;
                if (!string.IsNullOrWhiteSpace(req.GoogleProjectId)) root["Google"]!["ProjectId"] = req.GoogleProjectId;
                if (!string.IsNullOrWhiteSpace(req.GoogleCalendarId)) root["Google"]!["CalendarId"] = req.GoogleCalendarId;

                try {
                    // Only the lengths of the OAuth values are logged, with -1 for a null value.
                    // The empty catch keeps a missing logs folder or a locked file from stopping
                    // the save.
                    var logFile = System.IO.Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                        "EnlaceComercialPro_Data", "logs", "googleoauth_diag.log");
                    System.IO.File.AppendAllText(logFile,
                        $"[{DateTime.Now:HH:mm:ss}] POST credenciales: ClientId len={req.GoogleOAuthClientId?.Length ?? -1} Secret len={req.GoogleOAuthClientSecret?.Length ?? -1}{Environment.NewLine}");
                } catch { }

                if (root["GoogleOAuth"] == null) root["GoogleOAuth"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.GoogleOAuthClientId)) root["GoogleOAuth"]!["ClientId"] = req.GoogleOAuthClientId;
                if (!string.IsNullOrWhiteSpace(req.GoogleOAuthClientSecret)) root["GoogleOAuth"]!["ClientSecret"] = req.GoogleOAuthClientSecret;

                // Unlike the other sections, AI is created only when a provider is actually sent.
                if (!string.IsNullOrWhiteSpace(req.AIProvider))
                {
                    if (root["AI"] == null) root["AI"] = new JsonObject();
                    root["AI"]!["Provider"] = req.AIProvider;
                }

                if (root["Facturama"] == null) root["Facturama"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.FacturamaUser)) root["Facturama"]!["User"] = req.FacturamaUser;
                if (!string.IsNullOrWhiteSpace(req.FacturamaPassword)) root["Facturama"]!["Password"] = req.FacturamaPassword;
                // The flags are nullable, so an explicit false is stored, while an omitted flag
                // keeps its previous value.
                if (req.FacturamaSandbox is not null) root["Facturama"]!["Sandbox"] = req.FacturamaSandbox.Value;
                if (req.FacturamaEnabled is not null) root["Facturama"]!["Enabled"] = req.FacturamaEnabled.Value;

                if (root["Contabilidad"] == null) root["Contabilidad"] = new JsonObject();
                if (!string.IsNullOrWhiteSpace(req.CuentaBancos)) root["Contabilidad"]!["CuentaBancos"] = req.CuentaBancos;
                if (!string.IsNullOrWhiteSpace(req.CuentaVentas)) root["Contabilidad"]!["CuentaVentas"] = req.CuentaVentas;
                if (!string.IsNullOrWhiteSpace(req.CuentaIva16)) root["Contabilidad"]!["CuentaIva16"] = req.CuentaIva16;
                if (!string.IsNullOrWhiteSpace(req.CuentaIva8)) root["Contabilidad"]!["CuentaIva8"] = req.CuentaIva8;

                var options = new System.Text.Json.JsonSerializerOptions { WriteIndented = true };
                // The whole file is replaced with the merged tree, so any keys that were already
                // in it but not touched here are preserved.
                await System.IO.File.WriteAllTextAsync(persistentPath, root.ToJsonString(options));

                // The audit row is attempted only after the file is saved. Its failure is
                // swallowed, so the caller still gets success. With no connection string it is
                // skipped entirely.
                if (!string.IsNullOrEmpty(_connectionString))
                {
                    try {
                        using var conn = new SqlConnection(_connectionString);
                        await conn.ExecuteAsync(
                            "INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, 'ACTUALIZAR_CREDENCIALES', 'Se actualizaron las credenciales de integración (WhatsApp/IA/Google)')", 
                            new { u = User?.Identity?.Name ?? "sistema" });
                    } catch (Exception) { }
                }

                // The message asks for a restart because nothing here reloads the settings in
                // memory.
                return Ok(new { ok = true, message = "Credenciales guardadas correctamente. Reiniciar la app para aplicar cambios." });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { ok = false, message = "Error al guardar credenciales: " + ex.Message });
            }
        }

        /// <summary>
        /// For "abcdefghij" (length 10) the result is four asterisks followed by "efghij". Any
        /// value of six or fewer characters becomes all asterisks, and null or empty becomes "".
        /// </summary>
        private static string MaskSecret(string value)
        {
            if (string.IsNullOrEmpty(value)) return "";
            if (value.Length <= 6) return new string('*', value.Length);
            return new string('*', value.Length - 6) + value.Substring(value.Length - 6);
        }
    }
}
