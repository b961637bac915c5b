/*
 * Reads and writes configuration held in SQL Server through Dapper, and one handler reads values
 * from IConfiguration. The stored module-ID list is written as a JSON array by one handler, and
 * another reads it back to return matching view rows in that same order. A third lists depots that
 * are not deleted. A fourth changes a module parameter only when its row is flagged editable, then
 * writes an audit row. Each handler opens its own SqlConnection and shares only the connection
 * string; most turn exceptions into a 500 response carrying the exception message.
 */
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Controllers
{
    public partial class ConfiguracionController : ControllerBase
    {
        /// <summary>
        /// Returns view rows in the order of the stored list. Example: stored value "21, 158" is
        /// trimmed and wrapped to "[21, 158]", deserialized to [21, 158], and queried with IN
        /// (21,158). The loop then emits 21's row before 158's, whatever order the view returned
        /// them in. IDs with no row are dropped.
        /// </summary>
        [NonAction]
        [HttpGet("modulos-sdk-activos")]
        public async Task<IActionResult> GetModulosSdkActivos()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);

                // 1. Obtener los IDs permitidos desde ECP_Configuracion
                var configValue = await db.ExecuteScalarAsync<string>(
                    "SELECT Valor FROM ECP_Configuracion WHERE Clave='MODULOS_SDK_PERMITIDOS'");

                // A missing key makes ExecuteScalarAsync return null, so a missing, empty or
                // whitespace-only value all use the built-in default list.
                if (string.IsNullOrWhiteSpace(configValue))
                {
                    configValue = "[158, 21, 967, 155]";
                }

                // Limpiar el valor por si acaso viene sin corchetes exteriores o con espacios
                configValue = configValue.Trim();
                // Wrapping lets a bare comma list such as "1,2" parse as a JSON array.
                if (!configValue.StartsWith("[")) configValue = "[" + configValue + "]";

                List<int> activeIds;
                try
                {
                    // The literal "[]" yields an empty list, which ends in an empty response
                    // below. Malformed text or non-integer entries throw, and the catch uses the
                    // default list. For example, a stored "null" becomes "[null]", which cannot
                    // map to int, so it falls back too.
                    activeIds = System.Text.Json.JsonSerializer.Deserialize<List<int>>(configValue) ?? new List<int>();
                }
                catch
                {
                    activeIds = new List<int> { 158, 21, 967, 155 }; // Fallback
                }

                // Returning here avoids building "IN ()", which SQL Server rejects.
                if (activeIds.Count == 0)
                {
                    return Ok(new List<object>());
                }

                // 2. Consultar la vista de Britevex filtrando por los IDs
                string query = @"
                    SELECT 
                        ModuleID as moduleId,
                        DocumentTypeName as documentTypeName,
                        ModuleName as moduleName
                    FROM vwLBSModuleDocumentTypeName WITH(NOLOCK)
                    WHERE ModuleID IN (" + string.Join(",", activeIds) + ")";

                // Rows are dynamic. The moduleId alias in the SELECT is the member compared in the
                // loop below.
                var availableInViews = (await db.QueryAsync(query)).ToList();

                // 3. Mapear respetando el ORDEN del JSON (Reordenar como el usuario lo haya hecho)
                var results = new List<object>();
                foreach (var id in activeIds)
                {
                    // FirstOrDefault keeps only the first row when the view holds several rows for
                    // one ModuleID. An ID repeated in the stored list adds that same row again.
                    var info = availableInViews.FirstOrDefault(m => m.moduleId == id);
                    if (info != null)
                    {
                        results.Add(info);
                    }
                }

                return Ok(results);
            }
            catch (Exception ex)
            {
                // Connection, query and other failures all end here, with the exception message in
                // details.
                return StatusCode(500, new { error = "Error al consultar configuración", details = ex.Message });
            }
        }

        /// <summary>
        /// Lists depots whose DeletedOn is null, with null default flags reported as 0. DESC on
        /// DefaultDepotOut puts depots with the higher flag first, and SQL Server sorts NULL flags
        /// last. DepotID breaks ties.
        /// </summary>
        [NonAction]
        [HttpGet("almacenes-activos")]
        public async Task<IActionResult> GetAlmacenesActivos()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var result = await db.QueryAsync(@"
                    SELECT DepotID AS depotId, DepotName AS depotName, DepotTypeID AS depotTypeId,
                           ISNULL(DefaultDepotIn, 0) AS defaultIn, ISNULL(DefaultDepotOut, 0) AS defaultOut
                    FROM orgDepot
                    WHERE DeletedOn IS NULL
                    ORDER BY DefaultDepotOut DESC, DepotID ASC");
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = "Error al consultar almacenes", details = ex.Message });
            }
        }

        /// <summary>
        /// Stores req.moduleIds as a JSON array. The order sent is the order the module query later
        /// returns. A null moduleIds serializes as "null", which the reader turns into the default
        /// list. An empty list stores "[]" and makes the reader return nothing.
        /// </summary>
        [NonAction]
        [HttpPost("guardar-modulos-sdk")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> GuardarModulosSdk([FromBody] GuardarSdkRequest req)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var json = System.Text.Json.JsonSerializer.Serialize(req.moduleIds);

                // Updates the existing row when the key is present, instead of inserting a second
                // one. Nombre is set only on insert.
                var sql = @"
                    IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave = 'MODULOS_SDK_PERMITIDOS')
                    BEGIN
                        UPDATE ECP_Configuracion SET Valor = @json WHERE Clave = 'MODULOS_SDK_PERMITIDOS'
                    END
                    ELSE
                    BEGIN
                        INSERT INTO ECP_Configuracion (Clave, Valor, Nombre)
                        VALUES ('MODULOS_SDK_PERMITIDOS', @json, 'IDs de Módulos SDK')
                    END";

                // Dapper binds the anonymous property json to @json.
                await db.ExecuteAsync(sql, new { json });
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { success = false, error = "Error al guardar configuración", details = ex.Message });
            }
        }

        /// <summary>
        /// Checks the parameter row first and updates it only if UserEditable is set. An audit row
        /// is written only after the update touched a row.
        /// </summary>
        [NonAction]
        [HttpPost("britevex/eng-parameters/update")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> UpdateEngParameter([FromBody] EngParamRequest req)
        {
            // A null or empty connection string gets a 400 before any database work.
            if (string.IsNullOrEmpty(_connectionString)) return BadRequest();

            try
            {
                using var db = new SqlConnection(_connectionString);
                // Validar en BD que el parámetro sea permitido por diseño (UserEditable = 1)
                var paramInfo = await db.QueryFirstOrDefaultAsync<dynamic>(
                    @"SELECT ISNULL(UserEditable, 0) AS UserEditable, ParameterKey
                      FROM engModuleParameter WITH(NOLOCK)
                      WHERE ModuleParameterID = @Id", new { Id = req.ModuleParameterID });

                // No row has this ModuleParameterID.
                if (paramInfo is null)
                    return BadRequest(new { success = false, error = "Parámetro no encontrado." });

                // The ISNULL in the query already turns a null flag into 0. Convert.ToBoolean maps
                // 0 to false and any non-zero value to true.
                if (!Convert.ToBoolean(paramInfo.UserEditable ?? false))
                    return BadRequest(new { success = false, error = $"El parámetro '{paramInfo.ParameterKey}' está marcado como no editable por BriteVex y no puede modificarse desde el portal." });

                var sql = @"
                    UPDATE engModuleParameter
                    SET Value = @Valor, Hide = @Oculto
                    WHERE ModuleParameterID = @Id";

                // A null Valor is stored as an empty string, and the bool Oculto is sent as 1 or
                // 0.
                var rows = await db.ExecuteAsync(sql, new
                {
                    Id = req.ModuleParameterID,
                    Valor = req.Valor ?? "",
                    Oculto = req.Oculto ? 1 : 0
                });

                // Zero rows means the row was gone by the time of the update, so it gets the same
                // not-found reply as the check. The audit user falls back to "sistema" when there
                // is no identity name.
                if (rows > 0)
                {
                    // Registrar auditoría local
                    await db.ExecuteAsync(
                        "INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, 'MODIFICAR_ENG_PARAMETER', @Detalle)",
                        new { u = User?.Identity?.Name ?? "sistema", Detalle = $"Parámetro BriteVex '{paramInfo.ParameterKey}' (ID {req.ModuleParameterID}) modificado" });

                    return Ok(new { success = true });
                }
                else
                {
                    return BadRequest(new { success = false, error = "Parámetro no encontrado." });
                }
            }
            catch (Exception ex)
            {
                // This 500 body carries only the raw exception message, without the error/details
                // pair used by the other handlers.
                return StatusCode(500, new { success = false, error = ex.Message });
            }
        }

        /// <summary>
        /// Builds the folder path under the machine-wide common application data folder.
        /// CreateDirectory also makes any missing parent folders. The returned file path is not
        /// created here.
        /// </summary>
        private static string GetPersistentConfigPath()
        {
            var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "config");
            if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
            return Path.Combine(folder, "appsettings.Persistent.json");
        }

        /// <summary>
        /// Reads values from the injected IConfiguration. Keys that hold tokens, API keys,
        /// passwords, secrets or private keys go through MaskSecret. Other keys are returned as
        /// stored, or as a fixed default when missing: usually an empty string, otherwise a model
        /// name, "primary" or the AI provider name. The two GetValue&lt;bool&gt; flags default to
        /// true when their keys are absent.
        /// </summary>
        [NonAction]
        [HttpGet("credenciales")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult GetCredenciales([FromServices] Microsoft.Extensions.Configuration.IConfiguration config)
        {
            return Ok(new
            {
                // WhatsApp
                WhatsApp_Token          = MaskSecret(config["WhatsApp:Token"]),
                WhatsApp_PhoneNumberID  = config["WhatsApp:PhoneNumberID"] ?? "",
                WhatsApp_VerifyToken    = config["WhatsApp:VerifyToken"] ?? "",
                // Groq (IA principal)
                Groq_ApiKey             = MaskSecret(config["Groq:ApiKey"]),
                Groq_Model              = config["Groq:Model"] ?? "llama-3.1-8b-instant",
                // Gemini (IA alternativa)
                Gemini_ApiKey           = MaskSecret(config["Gemini:ApiKey"]),
                Gemini_Model            = config["Gemini:Model"] ?? "gemini-2.0-flash-lite",
                Gemini_SystemPrompt     = config["Gemini:SystemPrompt"] ?? "",
                // Google Service Account
                Google_Email            = config["Google:ServiceAccountEmail"] ?? "",
                Google_PrivateKey       = MaskSecret(config["Google:PrivateKey"]),
                Google_ProjectId        = config["Google:ProjectId"] ?? "",
                Google_CalendarId       = config["Google:CalendarId"] ?? "primary",
                // Google OAuth (Calendario)
                GoogleOAuth_ClientId      = config["GoogleOAuth:ClientId"] ?? "",
                GoogleOAuth_ClientSecret  = MaskSecret(config["GoogleOAuth:ClientSecret"]),
                AI_Provider             = config["AI:Provider"] ?? "Groq",
                // Facturama
                Facturama_User          = config["Facturama:User"] ?? "",
                Facturama_Password      = MaskSecret(config["Facturama:Password"]),
                Facturama_Sandbox       = config.GetValue<bool>("Facturama:Sandbox", true),
                Facturama_Enabled       = config.GetValue<bool>("Facturama:Enabled", true),
                // Contabilidad - Defaults contables para asientos
                Contabilidad_CuentaBancos = config["Contabilidad:CuentaBancos"] ?? "",
                Contabilidad_CuentaVentas = config["Contabilidad:CuentaVentas"] ?? "",
                Contabilidad_CuentaIva16  = config["Contabilidad:CuentaIva16"] ?? "",
                Contabilidad_CuentaIva8   = config["Contabilidad:CuentaIva8"] ?? ""
            });
        }
    }
}
