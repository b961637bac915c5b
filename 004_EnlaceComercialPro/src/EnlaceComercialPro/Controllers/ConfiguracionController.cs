/*
 * Serves HTTP endpoints over the ECP_Configuracion key/value table. They read and upsert module
 * flags whose keys start with MOD_, build a module display-name catalog that merges fixed defaults
 * with stored names, list PIN-protected modules, and store a JSON menu tree under the MENU_TREE
 * key. Each action opens its own SqlConnection from the shared _connectionString field, and the
 * module actions call EnsureColumnsAsync before querying. Writes require an admin role, while
 * reads need any authenticated user.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/configuracion")]
    [ApiController]
    [Authorize]
    public partial class ConfiguracionController : ControllerBase
    {
        // ── GET /api/configuracion/modulos-config ──
        [HttpGet("modulos-config")]
        public async Task<IActionResult> GetModulosConfig()
        {
            // Without a connection string the client gets an empty list instead of an error.
            if (string.IsNullOrEmpty(_connectionString))
                return Ok(Array.Empty<object>());

            using var db = new SqlConnection(_connectionString);
            // Awaited before the query because the SELECT reads the Nombre and RequierePin
            // columns.
            await EnsureColumnsAsync(db);
            // Activo is true only when Valor is exactly '1', so NULL or any other text reads as
            // false. Nombre falls back to the key, and keys containing MANTENIMIENTO are excluded.
            var rows = await db.QueryAsync<dynamic>(@"
                SELECT
                    RTRIM(Clave)                                                 AS Clave,
                    ISNULL(Nombre, Clave)                                        AS Nombre,
                    CASE WHEN Valor = '1' THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS Activo,
                    ISNULL(RequierePin, 0)                                        AS RequierePin
                FROM ECP_Configuracion
                WHERE Clave LIKE 'MOD_%' AND Clave NOT IN ('MOD_FACT_EXPRESS', 'MOD_MANTENIMIENTO') AND Clave NOT LIKE '%MANTENIMIENTO%'
                ORDER BY Clave");
            // The dynamic columns are cast so the JSON carries typed string and bool properties.
            return Ok(rows.Select(m => new {
                Clave = (string)m.Clave,
                Nombre = (string)m.Nombre,
                Activo = (bool)m.Activo,
                RequierePin = (bool)m.RequierePin
            }));
        }

        // ── POST /api/configuracion/modulos-config ──
        [HttpPost("modulos-config")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> UpdateModuloConfig([FromBody] ModuloConfigRequest req)
        {
            using var db = new SqlConnection(_connectionString);
            await EnsureColumnsAsync(db);
            // Activo is stored as the text "1" or "0", which matches the '1' test in
            // GetModulosConfig.
            var valor = req.Activo ? "1" : "0";
            // Upserts by key, so every save overwrites Nombre and RequierePin along with Valor.
            var sql = @"
                IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave = @Clave)
                    UPDATE ECP_Configuracion
                    SET Valor = @Valor, Nombre = @Nombre, RequierePin = @RequierePin
                    WHERE Clave = @Clave
                ELSE
                    INSERT INTO ECP_Configuracion (Clave, Valor, Nombre, RequierePin)
                    VALUES (@Clave, @Valor, @Nombre, @RequierePin)";
            // RequierePin is written as 1 or 0 so the RequierePin = 1 filter in GetModulosPin
            // matches it.
            await db.ExecuteAsync(sql, new { req.Clave, Valor = valor, req.Nombre, RequierePin = req.RequierePin ? 1 : 0 });
            return Ok(new { success = true });
        }

        // ── GET /api/configuracion/modulos-nombres ──
        [HttpGet("modulos-nombres")]
        public async Task<IActionResult> GetModulosNombres()
        {
            // Fixed defaults, returned unchanged when there is no database or no usable override.
            var catalogo = new Dictionary<string, string>
            {
                { "Inicio", "Inicio (Dashboard)" },
                { "ContraRecibos", "Contra Recibos" },
                { "Pedidos", "Pedidos Inteligentes" },
                { "Convertidor", "Excel a Contalink" },
                { "Reportes", "Módulo de Reportes" },
                { "Empleados", "Alta de Personal" },
                { "FacturasSDK", "Gestión Facturas SDK" },
                { "PagosSDK", "Gestión Pagos SDK" },
                { "CRM", "Gestión de Ventas (CRM)" },
                { "ADD", "Módulo ADD / Explorador" },
                { "ComprasXML", "Laboratorio Compras XML" }
            };

            if (!string.IsNullOrEmpty(_connectionString))
            {
                // If an exception is thrown mid-loop, the response keeps any overrides applied
                // before it and the defaults for the rest.
                try
                {
                    using var db = new SqlConnection(_connectionString);
                    await EnsureColumnsAsync(db);
                    var dbNames = await db.QueryAsync<dynamic>("SELECT Clave, ISNULL(Nombre, '') AS Nombre FROM ECP_Configuracion WHERE Clave LIKE 'MOD_%'");
                    
                    foreach (var r in dbNames)
                    {
                        string rawClave = r.Clave;
                        // Drops the four-character prefix, so "MOD_CRM" becomes "CRM". Keys of
                        // four characters or fewer are compared whole.
                        string claveRaw = rawClave.Length > 4 ? rawClave.Substring(4) : rawClave;
                        string nombre = r.Nombre;
                        // The case-insensitive match lets "MOD_crm" update the "CRM" entry while
                        // keeping the catalog's casing.
                        var claveEncontrada = catalogo.Keys.FirstOrDefault(k => k.Equals(claveRaw, StringComparison.OrdinalIgnoreCase));
                        // A blank stored name, or one equal to the full key such as "MOD_CRM",
                        // keeps the default. Keys missing from the catalog are ignored, so the
                        // response never grows beyond the fixed entries.
                        if (claveEncontrada != null && !string.IsNullOrWhiteSpace(nombre) && nombre != rawClave)
                        {
                            catalogo[claveEncontrada] = nombre;
                        }
                    }
                }
                catch (Exception) { /* Fallback on catalog (to avoid breaking UI) */ }
            }

            return Ok(catalogo);
        }

        // ── GET /api/configuracion/modulos-pin → claves con PIN ──
        [HttpGet("modulos-pin")]
        public async Task<IActionResult> GetModulosPin()
        {
            if (string.IsNullOrEmpty(_connectionString)) return Ok(Array.Empty<string>());
            // Any failure yields an empty list rather than an error status.
            try
            {
                using var db = new SqlConnection(_connectionString);
                await EnsureColumnsAsync(db);
                // Returns full keys with the MOD_ prefix, unlike the stripped keys used by
                // modulos-nombres.
                var rows = await db.QueryAsync<string>(
                    "SELECT Clave FROM ECP_Configuracion WHERE Clave LIKE 'MOD_%' AND RequierePin = 1");
                return Ok(rows.ToList());
            }
            catch { return Ok(Array.Empty<string>()); }
        }


        // ── GET /api/configuracion/menu-tree → Obtener el árbol customizado
        [HttpGet("menu-tree")]
        public async Task<IActionResult> GetMenuTree()
        {
            if (string.IsNullOrEmpty(_connectionString)) return Ok(new { success = false });
            using var db = new SqlConnection(_connectionString);
            // Returns null when no MENU_TREE row exists, and the response still reports success
            // with null data.
            var valor = await db.QueryFirstOrDefaultAsync<string>("SELECT Valor FROM ECP_Configuracion WHERE Clave = 'MENU_TREE'");
            return Ok(new { success = true, data = valor });
        }

        // ── POST /api/configuracion/menu-tree → Actualizar árbol customizado
        [HttpPost("menu-tree")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public async Task<IActionResult> UpdateMenuTree([FromBody] dynamic req)
        {
            if (string.IsNullOrEmpty(_connectionString)) return BadRequest();
            using var db = new SqlConnection(_connectionString);
            // The body is bound as a JSON element, and its raw text is stored verbatim without
            // parsing.
            string rawJson = req.GetRawText();
            // Upserts only Valor, so an existing MENU_TREE row keeps its other columns.
            var sql = @"
                IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave = 'MENU_TREE')
                    UPDATE ECP_Configuracion SET Valor = @Valor WHERE Clave = 'MENU_TREE'
                ELSE
                    INSERT INTO ECP_Configuracion (Clave, Valor) VALUES ('MENU_TREE', @Valor)";
            await db.ExecuteAsync(sql, new { Valor = rawJson });
            return Ok(new { success = true });
        }
    }
}
