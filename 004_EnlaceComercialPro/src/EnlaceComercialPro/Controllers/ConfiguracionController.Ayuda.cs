/*
 * Saves and deletes help entries in the SQL Server table ECP_Ayuda, and declares the JSON request
 * bodies used by the controller. GuardarAyuda creates the table if it is missing, then updates or
 * inserts depending on the request Id. EliminarAyuda deletes by Id. Each method opens its own
 * connection per call and turns any exception into a 500 response that carries the exception
 * message.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers
{
    public partial class ConfiguracionController : ControllerBase
    {
        /// <summary>
        /// Upserts one help entry. [NonAction] stops MVC from routing requests here, so the route
        /// and role attributes apply only if it is exposed as an action.
        /// </summary>
        [NonAction]
        [HttpPost("ayuda-guardar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> GuardarAyuda([FromBody] AyudaRequest req)
        {
            try {
                // Dapper opens this closed connection for each command, and the using declaration
                // disposes it when the method exits.
                using var db = new SqlConnection(_connectionString);
                // This runs before the write on every save, so the first save against an empty
                // database creates the table instead of failing.
                await db.ExecuteAsync(@"
                    IF NOT EXISTS (SELECT * FROM sys.tables WHERE name = 'ECP_Ayuda')
                    CREATE TABLE ECP_Ayuda (
                        Id INT IDENTITY(1,1) PRIMARY KEY,
                        ClaveModulo VARCHAR(50) NOT NULL,
                        Titulo NVARCHAR(200) NOT NULL DEFAULT '',
                        ContenidoMD NVARCHAR(MAX) NOT NULL DEFAULT '',
                        Orden INT NOT NULL DEFAULT 0,
                        Activo BIT NOT NULL DEFAULT 1,
                        FechaModificacion DATETIME NOT NULL DEFAULT GETDATE()
                    )");
                // Id 0 (the default when the JSON omits it) or any negative value takes the insert
                // path. An Id with no matching row updates nothing and still returns success.
                if (req.Id > 0) {
                    await db.ExecuteAsync(@"
                        UPDATE ECP_Ayuda SET Titulo=@Titulo, ContenidoMD=@ContenidoMD, ClaveModulo=@ClaveModulo, 
                        Orden=@Orden, Activo=@Activo, FechaModificacion=GETDATE() WHERE Id=@Id", req);
                } else {
                    // FechaModificacion is left to its GETDATE() default, and Id comes from the
                    // IDENTITY column, so any Id in the request is ignored here.
                    await db.ExecuteAsync(@"
                        INSERT INTO ECP_Ayuda (ClaveModulo, Titulo, ContenidoMD, Orden, Activo)
                        VALUES (@ClaveModulo, @Titulo, @ContenidoMD, @Orden, @Activo)", req);
                }
                return Ok(new { success = true });
            } catch (Exception e) { return StatusCode(500, new { success = false, error = e.Message }); }
        }

        /// <summary>
        /// Unlike GuardarAyuda, this does not create the table, so a missing table raises a SQL
        /// error and a 500 response.
        /// </summary>
        [NonAction]
        [HttpPost("ayuda-eliminar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> EliminarAyuda([FromBody] AyudaRequest req)
        {
            try {
                using var db = new SqlConnection(_connectionString);
                // Deleting an Id with no row affects zero rows and still reports success.
                await db.ExecuteAsync("DELETE FROM ECP_Ayuda WHERE Id=@Id", new { req.Id });
                return Ok(new { success = true });
            } catch (Exception e) { return StatusCode(500, new { success = false, error = e.Message }); }
        }

        // ─── REQUEST MODELS ───
        public class PinRequest { public string NuevoPin { get; set; } = string.Empty; }
        public class ModuloRequest { public string Clave { get; set; } = string.Empty; public bool Activo { get; set; } }
        public class ModuloConfigRequest { public string Clave { get; set; } = string.Empty; public string Nombre { get; set; } = string.Empty; public bool Activo { get; set; } public bool RequierePin { get; set; } }
        /// <summary>
        /// The list starts empty, so a body without moduleIds binds to an empty list rather than
        /// null.
        /// </summary>
        public class GuardarSdkRequest { public List<int> moduleIds { get; set; } = new(); }
        /// <summary>
        /// ModuleParameterID is a long, while AyudaRequest.Id is an int.
        /// </summary>
        public class EngParamRequest { public long ModuleParameterID { get; set; } public string Valor { get; set; } = string.Empty; public bool Oculto { get; set; } }
        public class CredencialesRequest
        {
            public string WhatsAppToken { get; set; } = string.Empty;
            public string WhatsAppPhoneId { get; set; } = string.Empty;
            public string WhatsAppVerifyToken { get; set; } = string.Empty;
            public string GroqApiKey { get; set; } = string.Empty;
            public string GroqModel { get; set; } = string.Empty;
            public string GeminiApiKey { get; set; } = string.Empty;
            public string GeminiModel { get; set; } = string.Empty;
            public string GeminiSystemPrompt { get; set; } = string.Empty;
            public string GoogleEmail { get; set; } = string.Empty;
            public string GooglePrivateKey { get; set; } = string.Empty;
            public string GoogleProjectId { get; set; } = string.Empty;
            public string GoogleCalendarId { get; set; } = string.Empty;
            public string GoogleOAuthClientId { get; set; } = string.Empty;
            public string GoogleOAuthClientSecret { get; set; } = string.Empty;
            public string AIProvider { get; set; } = string.Empty;
            public string FacturamaUser { get; set; } = string.Empty;
            public string FacturamaPassword { get; set; } = string.Empty;
            /// <summary>
            /// The nullable bools let a body that omits these fields be told apart from one that
            /// sends false.
            /// </summary>
            public bool? FacturamaSandbox { get; set; }
            public bool? FacturamaEnabled { get; set; }
            public string CuentaBancos { get; set; } = string.Empty;
            public string CuentaVentas { get; set; } = string.Empty;
            public string CuentaIva16 { get; set; } = string.Empty;
            public string CuentaIva8 { get; set; } = string.Empty;
        }
        /// <summary>
        /// Time, Path and AllowedDbs are nullable and may arrive as null. Enabled and Retention
        /// fall back to false and 0.
        /// </summary>
        public class BackupSettingsRequest { public bool Enabled { get; set; } public string? Time { get; set; } public string? Path { get; set; } public int Retention { get; set; } public List<string>? AllowedDbs { get; set; } }
    }

    /// <summary>
    /// Activo defaults to true, so an entry posted without it is stored as active, and Id defaults
    /// to 0, which selects the insert path.
    /// </summary>
    public class AyudaRequest { public int Id { get; set; } public string ClaveModulo { get; set; } = ""; public string Titulo { get; set; } = ""; public string ContenidoMD { get; set; } = ""; public int Orden { get; set; } public bool Activo { get; set; } = true; }
}
