/*
 * Serves the admin-only user management screen for the company database chosen by ICompanyContext.
 * Index loads the users with their linked business entity, the client and branch lists, and a
 * permission catalog that merges a fixed list with MOD_* rows from ECP_Configuracion. Guardar
 * creates or updates a user row, checking the license's user cap on creation, and then rewrites
 * that user's branch assignments. CambiarEstado sets the Activo flag, GetSesiones reports live
 * sessions together with cached license data, and CerrarSesion asks ActiveSessionService to end
 * one token or all of a user's sessions. Each method that queries opens its own SqlConnection from
 * the current connection string.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;
using BCrypt.Net;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// Every member inherits the Admin role requirement and the usuarios route prefix.
    /// </summary>
    [Authorize(Roles = "Admin")]
    [Route("usuarios")]
    public class UsuariosController : Controller
    {
        /// <summary>
        /// Supplies the connection string, so all queries go to whichever company database the
        /// context points to.
        /// </summary>
        private readonly ICompanyContext _companyContext;
        /// <summary>
        /// Read through GetCachedLicense for display and for the user cap, and asked for the live
        /// user count when a user is created.
        /// </summary>
        private readonly ILicenseService _licenseService;
        /// <summary>
        /// Holds the live session list that GetSesiones reads and CerrarSesion removes entries
        /// from.
        /// </summary>
        private readonly ActiveSessionService _sessions;

        /// <summary>
        /// Evaluated on every access rather than stored once, so each new connection uses whatever
        /// the company context returns at that moment.
        /// </summary>
        private string _conexion => _companyContext.ConnectionString;

        public UsuariosController(IConfiguration config, ILicenseService licenseService, ActiveSessionService sessions, ICompanyContext companyContext)
        {
            _companyContext = companyContext;
            _licenseService = licenseService;
            _sessions = sessions;
        }

        [HttpGet("")]
        public async Task<IActionResult> Index()
        {
            // One connection serves every query in this action; Dapper opens and closes it around
            // each call.
            using var db = new SqlConnection(_conexion);
            
            // Join con orgBusinessEntity para traer el nombre
            var usuarios = await db.QueryAsync(@"
                SELECT u.IdUsuario, u.Usuario, u.NombreCompleto, u.Rol, u.Activo, u.FechaCreacion, u.Permisos, u.Telefono, u.Email,
                       u.BusinessEntityID, b.OfficialName as EmpresaNombre
                FROM ECP_Usuarios u
                LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON u.BusinessEntityID = b.BusinessEntityID
                ORDER BY u.NombreCompleto");
                
            // Traer lista de clientes para ambos dropdowns (Admin y Cliente)
            var clientes = await db.QueryAsync<dynamic>("SELECT BusinessEntityID, OfficialName FROM orgBusinessEntity ORDER BY OfficialName");
            // The same client list feeds both dropdowns; users without a BusinessEntityID still
            // appear in the main list because of the LEFT JOIN.
            ViewBag.ListaClientes = clientes;

            // Catálogo dinámico: hardcoded base + módulos descubiertos desde ECP_Configuracion (MOD_*)
            var catalogoBase = new Dictionary<string, string>
            {
                { "Dashboard", "Dashboard (Administración)" },
                { "Dash_Cliente_Full", "Dashboard (Cliente - Completo)" },
                { "Dash_Ventas", "Dashboard Cliente: Ver Facturado" },
                { "Dash_Cobranza", "Dashboard Cliente: Ver Saldo" },
                { "Dash_Vencido", "Dashboard Cliente: Ver Vencido" },
                { "Dash_CR", "Dashboard Cliente: Ver Contra Recibos" },
                { "Dash_Avisos", "Dashboard Cliente: Ver Avisos" },
                { "Dash_Movimientos", "Dashboard Cliente: Ver Movimientos" },
                { "ResumenFinanciero", "Resumen Financiero" },
                { "ContraRecibos", "Contra Recibos" },
                { "POS", "Punto de Venta" },
                { "Pedidos", "Pedidos Inteligentes" },
                { "Convertidor", "Excel a Contalink" },
                { "Reportes", "Módulo de Reportes" },
                { "Empleados", "Alta de Personal" },
                { "Clientes", "Directorio Clientes" },
                { "ListaPrecios", "Lista de Precios" },
                { "SubirComprobante", "Subir Comprobante" },
                { "SubirEstado", "Cargar Estado Cuenta" },
                { "ConsultarEstado", "Historial Bancario" },
                { "Cumplimiento", "Cumplimiento Fiscal" },
                { "Respaldos", "Motor de Respaldos" },
                { "GestorModulos", "Gestor de Módulos" },
                { "FacturasSDK", "Facturas SDK (Visor)" },
                { "PagosSDK", "Pagos SDK (Visor)" },
                { "PedidosSDK", "Pedidos SDK (Visor)" },
                { "CotizacionesSDK", "Cotizaciones SDK (Visor)" },
                { "VentasSDK", "Ventas SDK (Visor)" },
                { "ProductosSDK", "Productos SDK (Visor)" },
                { "ClientesSDK", "Clientes SDK (Gestion)" },
                { "EmpresasSDK", "Empresas SDK (Gestion)" },
                { "Inventarios", "Inventarios" },
                { "Proveedores", "Proveedores" },
                { "ADD", "ADD (XML Recibidos)" }
            };

            // Collects the permission keys whose module is flagged RequierePin; it stays empty
            // when the column is missing or the lookup throws.
            var modulosConPin = new HashSet<string>();

            try
            {
                // Confirms the RequierePin column exists before selecting it, so an older schema
                // keeps the fixed catalog instead of failing the query.
                var esquemaActualizado = await db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(1) FROM sys.columns
                    WHERE object_id = OBJECT_ID('ECP_Configuracion') AND name = 'RequierePin'");

                if (esquemaActualizado > 0)
                {
                    var modulosBd = await db.QueryAsync(@"
                        SELECT Clave, ISNULL(Nombre,'') AS Nombre, ISNULL(RequierePin, 0) AS RequierePin
                        FROM ECP_Configuracion WHERE Clave LIKE 'MOD_%'");

                    foreach (var m in modulosBd)
                    {
                        // Drops the four-character prefix, so MOD_POS becomes POS; a key of four
                        // characters or fewer is used whole.
                        string clavePermiso = ((string)m.Clave).Length > 4
                            ? ((string)m.Clave).Substring(4)
                            : (string)m.Clave;

                        // The case-insensitive match lets mod_pos land on the existing POS key
                        // instead of adding a second entry.
                        var claveCoincidente = catalogoBase.Keys
                            .FirstOrDefault(k => k.Equals(clavePermiso, StringComparison.OrdinalIgnoreCase));

                        string nombreBd = (string)m.Nombre;
                        // Replaces the label only with a non-blank name that differs from the raw
                        // key; Clave MOD_POS with Nombre MOD_POS keeps Punto de Venta.
                        if (claveCoincidente != null && !string.IsNullOrWhiteSpace(nombreBd) && nombreBd != (string)m.Clave)
                        {
                            catalogoBase[claveCoincidente] = nombreBd;
                        }
                        else if (claveCoincidente == null && !catalogoBase.ContainsKey(clavePermiso))
                        {
                            // Modules not in the fixed list are added with their stored name, or
                            // with the stripped key when the name is blank.
                            string texto = !string.IsNullOrWhiteSpace(nombreBd) ? nombreBd : clavePermiso;
                            catalogoBase[clavePermiso] = texto;
                        }

                        // A matched module's PIN flag is recorded under the catalog's own casing,
                        // so it lines up with the dictionary keys.
                        if (m.RequierePin == true && claveCoincidente != null)
                        {
                            modulosConPin.Add(claveCoincidente);
                        }
                        else if (m.RequierePin == true)
                        {
                            modulosConPin.Add(clavePermiso);
                        }
                    }
                }
            }
            catch (Exception) { /* columnas aún no creadas: catálogo base sin bloqueo por PIN */ }

            // Assigned after the try, so the view always gets a catalog, including one partly
            // relabelled if the loop threw midway.
            ViewBag.ModulosDisponibles = catalogoBase;
            ViewBag.ModulosConPin = modulosConPin;

            // Sucursales disponibles (orgDepot). Fallback vacío.
            try
            {
                // Any error here leaves both branch lists empty instead of failing the page.
                ViewBag.ListaSucursales = await db.QueryAsync(@"SELECT DepotID as Id, DepotName as Nombre FROM orgDepot WITH(NOLOCK) ORDER BY DepotName");

                ViewBag.AsignacionesSucursales = new List<dynamic>();
            }
            catch
            {
                ViewBag.ListaSucursales = Enumerable.Empty<dynamic>();
                ViewBag.AsignacionesSucursales = Enumerable.Empty<dynamic>();
            }

            // The cached license may be null, so HWID and key fall back to placeholder text.
            var info = _licenseService.GetCachedLicense();
            ViewBag.HWID = info?.HWID ?? "NO-ASIGNADO";
            ViewBag.LicenseKey = info?.LicenseKey ?? "TRIAL";

            // Tells the view which menu entry is active.
            ViewData["MenuActivo"] = "Usuarios";
            return View(usuarios);
        }

        /// <summary>
        /// Creates the user when idUsuario is 0 and updates it otherwise, then replaces its branch
        /// assignments; each handled outcome redirects to Index with a TempData message.
        /// </summary>
        [NonAction]
        [HttpPost("guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar(
            [FromForm] int idUsuario, [FromForm] string usuario, [FromForm] string? password, 
            [FromForm] string nombreCompleto, [FromForm] string rol, [FromForm] string permisos, 
            [FromForm] int? businessEntityId,
            [FromForm] string? telefono, [FromForm] string? email,
            [FromForm] string? sucursales)
        {
            using var db = new SqlConnection(_conexion);

            // Defaults (compat con nuevos roles Operador/Lectura) y normalización
            var permisosFinales = string.IsNullOrEmpty(permisos) ? "Dashboard,ResumenFinanciero" : permisos;
            // Trims and removes every plus sign, so ' +52 55 1234 ' becomes '52 55 1234'; inner
            // spaces remain.
            var telefonoFinal = string.IsNullOrEmpty(telefono) ? "" : telefono.Trim().Replace("+", "");
            var emailFinal = string.IsNullOrEmpty(email) ? "" : email.Trim();
            // A missing or zero client id is stored as NULL, so a 0 from an empty dropdown never
            // links the user to an entity.
            var idClienteFinal = (businessEntityId.HasValue && businessEntityId != 0) ? businessEntityId : null;

            // Zero marks a new user; any other value is taken as the id of an existing row.
            if (idUsuario == 0)
            {
                // USUARIO NUEVO
                var existe = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM ECP_Usuarios WHERE Usuario = @Usuario", new { Usuario = usuario });
                // A duplicate username is rejected before the license check and the insert.
                if (existe > 0) { TempData["Error"] = "El nombre de usuario ya existe. Elige otro."; return RedirectToAction("Index"); }

                // Verificar límite de usuarios por licencia
                var info = _licenseService.GetCachedLicense();
                // The cap applies only to a valid license with a positive MaxUsers that is not the
                // UNLIMITED plan; otherwise creation goes ahead without counting.
                if (info.IsValid && info.MaxUsers > 0 && info.Plan != "UNLIMITED")
                {
                    int actuales;
                    try { actuales = await _licenseService.GetCurrentUserCountAsync(); }
                    catch (Exception ex) { TempData["Error"] = "Error al verificar límite de usuarios: " + ex.Message; return RedirectToAction("Index"); }
                    // With MaxUsers 5 and 5 current users, 5 >= 5 holds and a sixth user is
                    // refused.
                    if (actuales >= info.MaxUsers)
                    {
                        TempData["Error"] = $"Límite de usuarios alcanzado ({actuales}/{info.MaxUsers}). Actualice su licencia por AWS.";
                        return RedirectToAction("Index");
                    }
                }
                // Only the BCrypt hash is stored; each call uses a fresh salt, so equal passwords
                // give different hashes.
                var passHash = BCrypt.Net.BCrypt.HashPassword(password);
                await db.ExecuteAsync(@"INSERT INTO ECP_Usuarios (Usuario, Password, NombreCompleto, Rol, Activo, FechaCreacion, Permisos, BusinessEntityID, Telefono, Email) 
                                        VALUES (@Usuario, @Password, @NombreCompleto, @Rol, 1, GETDATE(), @Permisos, @BusinessEntityID, @Telefono, @Email)", 
                    new { Usuario = usuario, Password = passHash, NombreCompleto = nombreCompleto, Rol = rol, Permisos = permisosFinales, BusinessEntityID = idClienteFinal, Telefono = telefonoFinal, Email = emailFinal });
                    TempData["Exito"] = "Usuario creado correctamente.";
            }
            else
            {
                // EDITAR
                if (string.IsNullOrEmpty(password))
                {
                    // A blank password leaves the stored hash as it is, while every other field is
                    // overwritten.
                    await db.ExecuteAsync(@"UPDATE ECP_Usuarios SET Usuario = @Usuario, NombreCompleto = @NombreCompleto, Rol = @Rol, Permisos = @Permisos, BusinessEntityID = @BusinessEntityID, Telefono = @Telefono, Email = @Email WHERE IdUsuario = @IdUsuario", 
                        new { Usuario = usuario, NombreCompleto = nombreCompleto, Rol = rol, Permisos = permisosFinales, BusinessEntityID = idClienteFinal, Telefono = telefonoFinal, Email = emailFinal, IdUsuario = idUsuario });
                }
                else
                {
                    // A non-blank password replaces the hash together with the other fields.
                    var passHash = BCrypt.Net.BCrypt.HashPassword(password);
                    await db.ExecuteAsync(@"UPDATE ECP_Usuarios SET Usuario = @Usuario, Password = @Password, NombreCompleto = @NombreCompleto, Rol = @Rol, Permisos = @Permisos, BusinessEntityID = @BusinessEntityID, Telefono = @Telefono, Email = @Email WHERE IdUsuario = @IdUsuario", 
                        new { Usuario = usuario, Password = passHash, NombreCompleto = nombreCompleto, Rol = rol, Permisos = permisosFinales, BusinessEntityID = idClienteFinal, Telefono = telefonoFinal, Email = emailFinal, IdUsuario = idUsuario });
                }
                TempData["Exito"] = "Usuario actualizado correctamente.";
            }

            // --- LÓGICA PARA GUARDAR SUCURSALES ---
            int realId = idUsuario;
            if (realId == 0)
            {
                // A new user has no id yet, so it is read back by the username just inserted,
                // which the duplicate check keeps to one row.
                realId = await db.ExecuteScalarAsync<int>("SELECT IdUsuario FROM ECP_Usuarios WHERE Usuario = @Usuario", new { Usuario = usuario });
            }

            // 1. Eliminar anteriores
            await db.ExecuteAsync("DELETE FROM POS_UsuariosSucursales WHERE IdUsuario = @IdUsuario", new { IdUsuario = realId });

            // 2. Insertar nuevos
            if (!string.IsNullOrEmpty(sucursales))
            {
                // Select is lazy, so each item is parsed inside the loop; a value such as '3,a'
                // throws on 'a' after the user row, the DELETE and the insert for 3 have run.
                var sucursalesIds = sucursales.Split(',').Select(int.Parse);
                foreach (var sId in sucursalesIds)
                {
                    // One INSERT per branch id; an empty sucursales value leaves the user with no
                    // assignments once the DELETE above has run.
                    await db.ExecuteAsync("INSERT INTO POS_UsuariosSucursales (IdUsuario, SucursalId) VALUES (@IdUsuario, @SucursalId)", 
                        new { IdUsuario = realId, SucursalId = sId });
                }
            }

            // Both branches end here, so the page reloads and shows the TempData message set
            // above.
            return RedirectToAction("Index");
        }

        /// <summary>
        /// Stores activo as 1 or 0 for the given id; an id that matches no row changes nothing and
        /// still returns 200.
        /// </summary>
        [NonAction]
        [HttpPost("estado")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CambiarEstado([FromForm] int idUsuario, [FromForm] bool activo)
        {
            using var db = new SqlConnection(_conexion);
            await db.ExecuteAsync("UPDATE ECP_Usuarios SET Activo = @Activo WHERE IdUsuario = @IdUsuario", new { Activo = activo ? 1 : 0, IdUsuario = idUsuario });
            return Ok();
        }

        // ---- SESIONES ACTIVAS (Live sessions monitor) ----

        /// <summary>Devuelve la lista de sesiones vivas con detalles + el estado de la licencia.</summary>
        [NonAction]
        [HttpGet("api/sesiones")]
        public IActionResult GetSesiones()
        {
            // License fields come from the cache, so the reply shows the last loaded license
            // state.
            var info = _licenseService.GetCachedLicense();
            // total is the Count of this same list, so it matches the number of entries returned.
            var sesiones = _sessions.GetSesionesActivas();
            // Dates use fixed formats: HH:mm:ss for the short start time, dd/MM/yyyy HH:mm for the
            // full one, and yyyy-MM-dd or '-' for the expiry.
            return Ok(new
            {
                license = new
                {
                    plan = info.Plan ?? "Sin licencia",
                    valid = info.IsValid,
                    trial = info.IsTrial,
                    maxUsers = info.MaxUsers,
                    daysLeft = info.DaysLeft,
                    expiresAt = info.ExpiresAt?.ToString("yyyy-MM-dd") ?? "-",
                    message = info.Message ?? string.Empty
                },
                total = sesiones.Count,
                sesiones = sesiones.Select(s => new
                {
                    usuario = s.Usuario,
                    nombreCompleto = s.NombreCompleto,
                    rol = s.Rol,
                    ip = s.IP,
                    sessionToken = s.SessionToken,
                    desde = s.Desde.ToString("HH:mm:ss"),
                    desdeCompleto = s.Desde.ToString("dd/MM/yyyy HH:mm"),
                    minutosInactivo = s.MinutosInactivo
                })
            });
        }

        /// <summary>
        /// Body for CerrarSesion: Usuario is required, and a non-blank SessionToken narrows the
        /// close to that one session.
        /// </summary>
        public class CerrarSesionRequest { public string Usuario { get; set; } = string.Empty; public string SessionToken { get; set; } = string.Empty; }

        /// <summary>Cierra las cookies de autenticación del usuario indicado.</summary>
        [NonAction]
        [HttpPost("api/cerrar-sesion")]
        public IActionResult CerrarSesion([FromBody] CerrarSesionRequest req)
        {
            // A null body or a blank user is rejected before either kick runs.
            if (string.IsNullOrWhiteSpace(req?.Usuario)) return BadRequest();
            if (!string.IsNullOrWhiteSpace(req.SessionToken))
            {
                // On the token path only that session ends, and the user name appears only in the
                // reply text.
                _sessions.KickToken(req.SessionToken);
                return Ok(new { ok = true, mensaje = $"Sesión individual de {req.Usuario} cerrada." });
            }
            // Without a token, every session of the named user is ended.
            _sessions.KickUser(req.Usuario);
            return Ok(new { ok = true, mensaje = $"Todas las sesiones de {req.Usuario} cerradas." });
        }
    }
}
