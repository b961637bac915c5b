/*
 * Backup and contextual-help handlers of the configuration controller, each opening its own
 * SqlConnection from the shared _connectionString field. Backup settings are upserted as text into
 * the ECP_Configuracion key/value table. The BACKUP_PATH key saved by UpdateBackupSettings is the
 * folder that GetBackupFiles and DescargarRespaldo read. Each of those three methods falls back to
 * the same default folder when the key is missing or left empty. Backup-related actions write rows
 * to ECP_LogAuditoria, and GetBackupHistory reads those rows back. Help text lives in ECP_Ayuda,
 * which both help readers create on demand; only ObtenerAyuda seeds it with default rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers;

public partial class ConfiguracionController
{
    // ==========================================
    // GESTIÓN DE RESPALDOS (BACKUP)
    // ==========================================
    [NonAction]
    [HttpGet("backup-history")]
    public async Task<IActionResult> GetBackupHistory()
    {
        // Returns at most the ten newest audit rows by IdLog whose Accion contains RESPALDO or
        // DESCARGA. That matches the AJUSTAR_RESPALDOS, DESCARGA_RESPALDO and DESCARGA_RECHAZADA
        // entries written below. Fecha is formatted by SQL Server as day/month/year hour:minute
        // text, so the client receives a string, not a date.
        try
        {
            using var db = new SqlConnection(_connectionString);
            var q = @"
                    SELECT TOP 10 FORMAT(Fecha, 'dd/MM/yyyy HH:mm') as Fecha, Detalle 
                    FROM ECP_LogAuditoria 
                    WHERE Accion LIKE '%RESPALDO%' OR Accion LIKE '%DESCARGA%'
                    ORDER BY IdLog DESC";
            // The non-generic Dapper QueryAsync yields dynamic rows, so the JSON keys are exactly
            // the SELECT aliases, Fecha and Detalle.
            var res = await db.QueryAsync(q);
            return Ok(res);
        }
        catch (Exception ex)
        {
            // Any failure, whether connecting or running the query, becomes a 500 with ok=false
            // and the exception message appended to the text.
            return StatusCode(500, new { ok = false, msg = "Error leyendo historial: " + ex.Message });
        }
    }
    [NonAction]
    [HttpPost("backup-settings")]
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> UpdateBackupSettings([FromBody] BackupSettingsRequest req)
    {
        try
        {
            // One connection serves all six statements, and there is no transaction. If a later
            // upsert fails, keys already written stay saved, the rest keep their old values, and
            // no audit row is added.
            using var db = new SqlConnection(_connectionString);

            // Every setting gets its own parameter set with the same @Clave/@Valor names, so the
            // single upsert statement below works for all five keys; every value is stored as
            // text.
            var pEnabled = new Dapper.DynamicParameters();
            pEnabled.Add("@Clave", "BACKUP_ENABLED");
            // The boolean is stored as "1" or "0" text.
            pEnabled.Add("@Valor", req.Enabled ? "1" : "0");

            var pTime = new Dapper.DynamicParameters();
            pTime.Add("@Clave", "BACKUP_TIME");
            // Only a null Time falls back to "03:00"; any other string, including an empty one, is
            // stored unchanged and not checked for format.
            pTime.Add("@Valor", req.Time ?? "03:00");

            var pPath = new Dapper.DynamicParameters();
            pPath.Add("@Clave", "BACKUP_PATH");
            // A null or empty path is replaced with the same default folder that the file-listing
            // and download methods fall back to.
            pPath.Add("@Valor", string.IsNullOrEmpty(req.Path) ? "C:\\Compac\\Respaldos" : req.Path);

            var pRetention = new Dapper.DynamicParameters();
            pRetention.Add("@Clave", "BACKUP_RETENTION");
            // Retention has a floor of 2 and no ceiling: 0 or -5 are saved as "2", while 7 is
            // saved as "7".
            int safeRetention = req.Retention < 2 ? 2 : req.Retention;
            pRetention.Add("@Valor", safeRetention.ToString());

            var pDbs = new Dapper.DynamicParameters();
            pDbs.Add("@Clave", "BACKUP_DBS");
            // Serializar la lista a JSON crudo
            string jsonCol = req.AllowedDbs != null ? System.Text.Json.JsonSerializer.Serialize(req.AllowedDbs) : "[]";
            // A null AllowedDbs is saved as an empty JSON array, so the key always holds JSON
            // array text; a non-null value is saved as whatever JsonSerializer produces for it.
            pDbs.Add("@Valor", jsonCol);

            // The statement updates the row when the key exists and inserts it otherwise, so each
            // call leaves at most one row per Clave provided the table started that way.
            string upserQuery = @"
                    IF EXISTS(SELECT 1 FROM ECP_Configuracion WHERE Clave = @Clave)
                        UPDATE ECP_Configuracion SET Valor = @Valor WHERE Clave = @Clave
                    ELSE
                        INSERT INTO ECP_Configuracion (Clave, Valor) VALUES (@Clave, @Valor)";

            // The five keys are written one after another; an exception at any point skips the
            // remaining keys and the audit insert and goes to the 500 handler.
            await db.ExecuteAsync(upserQuery, pEnabled);
            await db.ExecuteAsync(upserQuery, pTime);
            await db.ExecuteAsync(upserQuery, pPath);
            await db.ExecuteAsync(upserQuery, pRetention);
            await db.ExecuteAsync(upserQuery, pDbs);

            // The audit row records the signed-in user's name, or "sistema" when no identity name
            // is available, with fixed detail text.
            await db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, 'AJUSTAR_RESPALDOS', 'Se actualizó la política de respaldos automáticos y multi-empresa')",
                new { u = User?.Identity?.Name ?? "sistema" });

            return Ok(new { ok = true, msg = "Configuracin de respaldos guardada correctamente." });
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { ok = false, msg = "Error al guardar config de respaldos: " + ex.Message });
        }
    }

    [NonAction]
    [HttpPost("force-backup")]
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public IActionResult ForceBackup([FromServices] IServiceProvider serviceProvider)
    {
        // The static IsBackingUp flag on ScheduledBackupService is only read here. While it is
        // set, the request gets a 400 and no second run is queued.
        if (EnlaceComercialPro.Services.ScheduledBackupService.IsBackingUp)
        {
            return BadRequest(new { ok = false, msg = "Ya hay un respaldo en curso." });
        }

        // Ejecución asíncrona (fire and forget) para la UI
        _ = Task.Run(async () => 
        {
            // The task is discarded, so the response does not wait for the backup. Exceptions from
            // ForceBackupAsync are not observed by this method and never reach the client. The
            // injected service provider is handed to the background run as-is.
            await EnlaceComercialPro.Services.ScheduledBackupService.ForceBackupAsync(serviceProvider);
        });
        
        // ok=true only means the run was queued. Completion has to be checked through the history
        // or the file list.
        return Ok(new { ok = true, msg = "Respaldo manual iniciado. Toma unos segundos en completarse." });
    }

    [NonAction]
    [HttpGet("backup-files")]
    public async Task<IActionResult> GetBackupFiles()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var sql = "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'BACKUP_PATH'";
            // QueryFirstOrDefaultAsync returns null when there is no BACKUP_PATH row, and only
            // that case uses the default folder.
            var path = await db.QueryFirstOrDefaultAsync<string>(sql) ?? @"C:\Compac\Respaldos";
            
            var dir = new System.IO.DirectoryInfo(path);
            // A folder that does not exist yields an empty list with status 200 rather than an
            // error.
            if (!dir.Exists)
            {
                return Ok(new List<object>());
            }

            // Any file whose name contains "Backup_" and has any extension is listed, newest write
            // time first. The date uses the server's local time. Size is shown in megabytes with
            // two decimals: 3,670,016 bytes / 1024 = 3584 KB, and / 1024 again gives "3.50".
            var files = dir.GetFiles("*Backup_*.*")
                           .OrderByDescending(f => f.LastWriteTime)
                           .Select(f => new
                           {
                               nombre = f.Name,
                               fecha = f.LastWriteTime.ToString("dd/MM/yyyy HH:mm"),
                               tama = (f.Length / 1024.0 / 1024.0).ToString("0.00")
                           }).ToList();

            return Ok(files);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { ok = false, msg = "Error leyendo archivos: " + ex.Message });
        }
    }
    [NonAction]
    [HttpGet("descargar-respaldo")]
    [Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public async Task<IActionResult> DescargarRespaldo([FromQuery] string archivo)
    {
        // An empty or whitespace name is rejected with 400 before any database access or role
        // check.
        if (string.IsNullOrWhiteSpace(archivo))
            return BadRequest("Nombre de archivo no válido.");

        // Auditoría de intento de descarga sin privilegios (Aunque la capa de arriba ya lo bloquea)
        if (!User.IsInRole("Admin") && !User.IsInRole("SuperAdmin") && !User.IsInRole("Administrador"))
        {
            // This repeats the three roles of the Authorize attribute. A caller without any of
            // them gets a DESCARGA_RECHAZADA audit row only when a connection string is set, and
            // then a 401. The insert runs outside the try, so a database failure here is not
            // converted to the 500 response below.
            if (!string.IsNullOrEmpty(_connectionString))
            {
                using var dbLog = new SqlConnection(_connectionString);
                await dbLog.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@U, 'DESCARGA_RECHAZADA', @Detalle)",
                    new { U = User.Identity?.Name ?? "Anónimo", Detalle = "Intento no autorizado de descargar: " + archivo });
            }
            return Unauthorized("Solo administradores pueden descargar respaldos por seguridad.");
        }

        try
        {
            using var db = new SqlConnection(_connectionString);
            var sql = "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'BACKUP_PATH'";
            // Same lookup and null fallback as GetBackupFiles, so downloads come from the folder
            // that is listed there.
            var basePath = await db.QueryFirstOrDefaultAsync<string>(sql) ?? @"C:\Compac\Respaldos";
            
            // Validación estricta anti Path-Traversal (Ej: intentar subir ../../Windows/System32/archivo.exe)
            var validFileName = System.IO.Path.GetFileName(archivo);
            // GetFileName keeps only the last path segment; for example "sub/Backup_A.bak" becomes
            // "Backup_A.bak". As a result, only files sitting directly in the backup folder can be
            // reached.
            var fullPath = System.IO.Path.Combine(basePath, validFileName);

            // A file that is missing from the backup folder gives a 404, and no download audit row
            // is written for it.
            if (!System.IO.File.Exists(fullPath))
                return NotFound("El archivo de respaldo no se encontró en el servidor.");

            // Auditar que alguien está exportando el archivo físico
            await db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@U, 'DESCARGA_RESPALDO', @Detalle)",
                new { U = User.Identity?.Name ?? "Admin", Detalle = $"Descargó físicamente el archivo: {validFileName} desde la IP: {HttpContext.Connection.RemoteIpAddress}" });

            // The audit row is already written at this point, so a failure opening the file still
            // leaves a DESCARGA_RESPALDO entry. FileShare.Read lets other readers open the file at
            // the same time. The stream is handed to the FileStreamResult, which disposes it after
            // sending.
            var stream = new System.IO.FileStream(fullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
            // The generic binary content type with a download name makes the response an
            // attachment named after the stripped file name.
            return File(stream, "application/octet-stream", validFileName);
        }
        catch (Exception ex)
        {
            // Unlike the other handlers, this error body is plain text rather than an ok/msg
            // object.
            return StatusCode(500, "Error al procesar la descarga: " + ex.Message);
        }
    }

    [NonAction]
    [HttpGet("catalogo-contabilidad")]
    public async Task<IActionResult> GetCatalogoContabilidad()
    {
        // Without a connection string the method returns an empty array with 200 instead of
        // attempting a connection.
        if (string.IsNullOrEmpty(_connectionString))
            return Ok(new object[0]); // Fallback seguro

        try
        {
            using var db = new SqlConnection(_connectionString);
            // engrefAccountingCatalog es la tabla estándar de catálogo contable BriteVex

            var sql = @"
                    SELECT 
                        AccountingCatalogID as Id, 
                        AliasAccountNumber as Alias, 
                        AccountName as Nombre 
                    FROM engrefAccountingCatalog WITH(NOLOCK) 
                    WHERE DeletedOn IS NULL AND Type = 1 -- Solo afectables
                    ORDER BY AliasAccountNumber";

            // Rows come back as Id, Alias and Nombre, limited to undeleted Type = 1 accounts and
            // sorted by alias. WITH(NOLOCK) reads without shared locks, so uncommitted changes can
            // appear in the result.
            var result = await db.QueryAsync(sql);
            return Ok(result);
        }
        catch (Exception ex)
        {
            // The exception text is returned in a separate err field, while msg stays fixed.
            return StatusCode(500, new { ok = false, msg = "Error leyendo catálogo", err = ex.Message });
        }
    }

    // ==========================================
    // SISTEMA DE AYUDA CONTEXTUAL
    // ==========================================
    [NonAction]
    [HttpGet("ayuda/{claveModulo}")]
    public async Task<IActionResult> ObtenerAyuda(string claveModulo)
    {
        try
        {
            // Each call first ensures the table exists, then seeds it if it is empty, then returns
            // the active rows for the requested module ordered by Orden. An unknown module key
            // returns an empty list with 200.
            using var db = new SqlConnection(_connectionString);
            
            // Auto-crear tabla si no existe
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
            
            // Seed defaults si la tabla está vacía
            var count = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_Ayuda");
            // Seeding depends on the total row count, inactive rows included. Deactivating every
            // help row therefore does not bring the defaults back, but deleting all rows makes the
            // next call reseed.
            if (count == 0)
            {
                await SeedAyudaDefaults(db);
            }
            
            // The module key goes in as the @Clave parameter and is compared by equality; only
            // rows with Activo = 1 are returned.
            var resultado = await db.QueryAsync(
                @"SELECT ClaveModulo, Titulo, ContenidoMD, Orden 
                  FROM ECP_Ayuda 
                  WHERE ClaveModulo = @Clave AND Activo = 1
                  ORDER BY Orden", new { Clave = claveModulo });
            
            return Ok(resultado);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { ok = false, msg = "Error cargando ayuda", err = ex.Message });
        }
    }
    
    /// <summary>
    /// Inserts each default tuple as one row; Activo and FechaModificacion take their column
    /// defaults (1 and the current date). Orden restarts at 1 within each module, which is the
    /// order ObtenerAyuda sorts by.
    /// </summary>
    private async Task SeedAyudaDefaults(SqlConnection db)
    {
        var sql = "INSERT INTO ECP_Ayuda (ClaveModulo, Titulo, ContenidoMD, Orden) VALUES (@M, @T, @C, @O)";
        
        // Each tuple is (module key, title, Markdown body, order). The \n escapes become real line
        // breaks in the stored ContenidoMD.
        var defaults = new List<(string, string, string, int)>
        {
            // ── PEDIDOS ──
            ("PEDIDOS", "¿Qué es este módulo?", 
             "El módulo de **Pedidos** permite crear, consultar y administrar órdenes de venta antes de que se conviertan en facturas en BriteVex.\n\n- Los pedidos se sincronizan automáticamente con el SDK\n- Puedes asignar cliente, productos, precios y condiciones de pago\n- El estado del pedido se actualiza en tiempo real", 1),
            ("PEDIDOS", "Cómo crear un pedido", 
             "## Pasos\n- Haz clic en el botón **+ Nuevo Pedido**\n- Selecciona el **cliente** del catálogo\n- Agrega **productos** usando el buscador\n- Verifica las **cantidades y precios**\n- Haz clic en **Guardar**", 2),
            ("PEDIDOS", "Tips y buenas prácticas", 
             "- Siempre verifica el **RFC** del cliente antes de crear el pedido\n- Usa el campo de **comentarios** para instrucciones especiales\n- Los pedidos cancelados no se eliminan, quedan como referencia\n- Puedes **duplicar** un pedido existente para agilizar capturas recurrentes", 3),
            
            // ── CLIENTES ──
            ("CLIENTES", "¿Qué es este módulo?", 
             "El módulo de **Gestión de Clientes** es el catálogo maestro de todas las empresas y personas físicas registradas.\n\n- Sincronizado con BriteVex vía SDK\n- Incluye RFC, condiciones de pago, límite de crédito y clasificación", 1),
            ("CLIENTES", "Funciones principales", 
             "## Acciones disponibles\n- **Buscar**: Filtra por nombre, RFC o código\n- **Nuevo Cliente**: Registra un cliente nuevo (se sincroniza con BriteVex)\n- **Editar**: Modifica datos fiscales, contacto y condiciones\n- **Ver estado de cuenta**: Consulta saldos, facturas y pagos\n- **Exportar**: Descarga el catálogo en formato Excel", 2),

            // ── CONTRARECIBOS ──
            ("CONTRARECIBOS", "¿Qué es este módulo?", 
             "Los **Contra Recibos** confirman la recepción de facturas por parte del cliente y establecen una fecha de pago comprometida.\n\n- Permiten dar seguimiento a la cobranza\n- Incluyen fecha de vencimiento y estatus de pago\n- Se vinculan directamente con las facturas del SDK", 1),
            ("CONTRARECIBOS", "Flujo de trabajo", 
             "## Proceso estándar\n- **Crear CR**: Selecciona cliente y facturas pendientes\n- **Asignar fecha de pago**: El cliente confirma cuándo pagará\n- **Seguimiento**: El sistema alerta cuando el CR está por vencer\n- **Cierre**: Se marca como pagado cuando se recibe el depósito", 2),

            // ── PRODUCTOS ──
            ("PRODUCTOS", "¿Qué es este módulo?", 
             "El catálogo de **Productos** contiene todos los artículos, servicios y mercancías disponibles para venta.\n\n- Sincronizado con BriteVex Comercial\n- Incluye código, descripción, precio, unidad de medida y existencias", 1),

            // ── FACTURAS SDK ──
            ("FACTURAS_SDK", "¿Qué es este módulo?", 
             "El módulo de **Facturas SDK** muestra todas las facturas generadas en BriteVex Comercial, extraídas vía SDK.\n\n- Visualización en tiempo real de documentos timbrados\n- Incluye UUID, estado SAT, montos y fechas\n- Permite consultar el XML y PDF asociados", 1),

            // ── PAGOS SDK ──
            ("PAGOS_SDK", "¿Qué es este módulo?", 
             "El módulo de **Pagos SDK** muestra los complementos de pago (REP) generados en BriteVex.\n\n- Cada pago se vincula con una o más facturas\n- Incluye UUID del complemento, monto aplicado y fecha", 1),

            // ── PROVEEDORES ──
            ("PROVEEDORES", "¿Qué es este módulo?", 
             "El módulo de **Proveedores** gestiona el catálogo de empresas a las que se realizan compras.\n\n- Sincronizado con BriteVex\n- Base para el módulo de Compras y XML Recibidos", 1),

            // ── CUMPLIMIENTO FISCAL ──
            ("CUMPLIMIENTO", "¿Qué es este módulo?", 
             "El módulo de **Cumplimiento Fiscal** permite verificar y auditar la situación fiscal.\n\n- Comparativo de XML emitidos vs recibidos\n- Detección de facturas no registradas en contabilidad", 1),

            // ── CONVERTIDOR ──
            ("CONVERTIDOR", "¿Qué es este módulo?", 
             "El **Convertidor** permite importar datos masivamente desde archivos Excel o CSV hacia BriteVex.\n\n- Importación de catálogos (clientes, productos)\n- Carga masiva de movimientos\n- Validación previa antes de la inyección", 1),

            // ── EMPLEADOS ──
            ("EMPLEADOS", "¿Qué es este módulo?", 
             "El módulo de **Recursos Humanos** gestiona el catálogo de empleados.\n\n- Datos personales, puesto y departamento\n- Control de acceso al sistema\n- Vinculación con roles y permisos", 1),

            // ── CONFIGURACIÓN ──
            ("CONFIGURACION", "¿Qué es este módulo?", 
             "La **Configuración del Sistema** es el panel central de administración.\n\nDesde aquí puedes gestionar:\n- **General**: Ajustes globales\n- **BriteVex**: Parámetros del SDK\n- **Integraciones**: Conexiones con servicios externos\n- **Usuarios**: Gestión de accesos y permisos\n- **Sistema**: Salud, respaldos y diagnósticos", 1),

            // ── SALUD DEL SISTEMA ──
            ("SALUD", "¿Qué es este módulo?", 
             "El módulo de **Salud del Sistema** monitorea el estado operativo de todos los componentes.\n\n- Estado de la conexión a SQL Server\n- Estado del SDK de BriteVex\n- Uso de memoria y CPU\n- Verificación de servicios externos", 1),

            // ── ACCESO REMOTO ──
            ("ACCESO_REMOTO", "¿Qué es este módulo?", 
             "El **Acceso Remoto** permite conectar el sistema desde cualquier ubicación usando un túnel seguro de Cloudflare.\n\n- No requiere abrir puertos en el router\n- Conexión cifrada de extremo a extremo\n- Se genera una URL única para acceso externo", 1),

            // ── RESPALDOS ──
            ("RESPALDOS", "¿Qué es este módulo?", 
             "El **Motor de Respaldos** protege la información generando copias de seguridad de la base de datos.\n\n- Respaldos automáticos programables por hora\n- Respaldos manuales bajo demanda\n- Compresión automática (~90% menos espacio)", 1),
            ("RESPALDOS", "Configuración", 
             "## Opciones\n- **Hora de respaldo**: Define cuándo se ejecuta el respaldo automático\n- **Ruta de destino**: Carpeta donde se guardan los archivos .bak\n- **Retención**: Cuántos respaldos conservar antes de rotar\n\n> Los respaldos incluyen compresión SQL Server nativa. Un respaldo de 3 GB se reduce a ~350 MB", 2),

            // ── GESTOR DE MÓDULOS ──
            ("GESTOR_MODULOS", "¿Qué es este módulo?", 
             "El **Gestor de Módulos** permite activar o desactivar las funcionalidades del sistema.\n\n- Cada módulo se puede encender/apagar individualmente\n- Los módulos desactivados desaparecen del menú lateral\n- Los cambios se aplican inmediatamente", 1),

            // ── SDK BRIDGE ──
            ("SDK_BRIDGE", "¿Qué es este módulo?", 
             "El **SDK Bridge** es el puente de comunicación entre Enlace Comercial y BriteVex Comercial.\n\n- Define qué tipos de documento se sincronizan\n- Activa/desactiva la exportación por tipo\n- Vincula documentos ERP con conceptos BriteVex", 1),

            // ── PLANTILLAS ──
            ("PLANTILLAS", "¿Qué es este módulo?", 
             "El **Gestor de Plantillas** permite personalizar las plantillas de impresión de documentos comerciales.\n\n- Editor de código integrado (Monaco Editor)\n- Vista previa en tiempo real\n- Soporte para HTML, CSS y variables dinámicas", 1),

            // ── USUARIOS ──
            ("USUARIOS", "¿Qué es este módulo?", 
             "La **Gestión de Usuarios** controla quién puede acceder al sistema y qué permisos tiene.\n\n- Roles: Administrador, Vendedor, Cliente, Compras\n- Permisos granulares por módulo\n- Control de sesiones activas", 1),
            ("USUARIOS", "Roles disponibles", 
             "## Tipos de usuario\n- **Administrador**: Acceso total a todos los módulos y configuración\n- **Vendedor**: Acceso a pedidos, clientes y facturación\n- **Cliente**: Acceso limitado a su propia información\n- **Compras**: Acceso a proveedores y compras", 2),
        };
        
        // Rows are inserted one at a time on the caller's connection without a transaction. A
        // failure midway leaves a partial seed, and because the count is then nonzero, later calls
        // will not reseed.
        foreach (var (m, t, c, o) in defaults)
        {
            await db.ExecuteAsync(sql, new { M = m, T = t, C = c, O = o });
        }
    }
    
    [NonAction]
    [HttpGet("ayuda-admin")]
    public async Task<IActionResult> ObtenerAyudaAdmin()
    {
        try
        {
            // This creates the table when missing but never seeds it, so before the first
            // ObtenerAyuda call it returns an empty list.
            using var db = new SqlConnection(_connectionString);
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
            // Unlike ObtenerAyuda, this returns every row, inactive ones included, with all
            // columns such as Id, Activo and FechaModificacion. Rows are grouped by module and
            // then by Orden.
            var resultado = await db.QueryAsync(@"SELECT * FROM ECP_Ayuda ORDER BY ClaveModulo, Orden");
            return Ok(resultado);
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { ok = false, msg = ex.Message });
        }
    }
}
