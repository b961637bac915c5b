/*
 * Part of the purchasing-flow controller: it serves the flow's default settings with suppliers and
 * fixed choice lists, returns the scheduled letters for a product and supplier, records a supplier
 * cost change, and creates or updates supplier branches. It also holds a helper that writes a
 * supplier XML to a folder whose path comes from the database. Each action opens its own
 * SqlConnection, validates input before any database work, and hands that connection to shared
 * helpers. The tenant is resolved from the supplier before tenant-scoped reads or writes. Every
 * action catches all exceptions, logs them and returns a generic 500 body.
 */
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // GET config-bootstrap: valores por defecto del flujo, proveedores y catalogos SAT.
    [HttpGet("config-bootstrap")]
    public async Task<IActionResult> ConfigBootstrap()
    {
        try
        {
            // The connection lives only for this request and is disposed by the using declaration
            // when the method returns.
            using var db = new SqlConnection(_connectionString);
            var cfg = await GetConfigClavesAsync(db);
            var proveedores = await GetProveedoresAsync(db, 500);

            // Picks the first setting with an exactly matching Clave and falls back to an empty
            // string. So a missing ComprasFlujoEfos becomes "" and efos becomes false, and a
            // missing ComprasFlujoEfosSituaciones is replaced by "Definitivo".
            string Valor(string clave) => cfg.FirstOrDefault(c => c.Clave == clave)?.Valor ?? "";

            // The response has three parts: the stored defaults (the two flags are true only when
            // stored as "1"), the supplier list capped at 500 by the helper call, and the choice
            // lists the client uses to render its selectors.
            return Ok(new
            {
                ok = true,
                globalDef = new
                {
                    formaPago = Valor("ComprasFlujoFormaPago"),
                    usoCFDI = Valor("ComprasFlujoUsoCFDI"),
                    metodoPago = Valor("ComprasFlujoMetodoPago"),
                    efos = Valor("ComprasFlujoEfos") == "1",
                    efosSituaciones = Valor("ComprasFlujoEfosSituaciones") == ""
                        ? "Definitivo"
                        : Valor("ComprasFlujoEfosSituaciones"),
                    opinion32D = Valor("ComprasFlujoOpinion32D") == "1"
                },
                proveedores,
                catalogos = new
                {
                    formaPago = _catFormaPago,
                    usoCFDI = _catUsoCFDI,
                    metodoPago = _catMetodoPago,
                    efosSituaciones = new[] { "Presunto", "Definitivo", "Desvirtuado", "Sentencia favorable" },
                    opinion32D = new[] { "Positiva", "Negativa", "Sin opinión" }
                }
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al obtener config de flujo de compras");
            // Clients only ever see "Error interno"; the exception detail goes to the log alone.
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error interno" });
        }
    }

    [HttpGet("letras-programacion/{productoId:long}/{proveedorId:long}")]
    public async Task<IActionResult> GetLetrasProgramacion(long productoId, long proveedorId)
    {
        // Both ids must be positive, so a call like 0/15 is rejected before any connection is
        // opened.
        if (productoId <= 0 || proveedorId <= 0)
            return BadRequest(new { ok = false, error = "Parámetros inválidos" });

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            var tenantId = await ResolveTenantFromProvIdAsync(db, proveedorId);
            // An unresolved tenant is not treated as an error here: the caller gets ok with an
            // empty list. UpsertMeta, by contrast, answers 404 for the same case.
            if (tenantId <= 0) return Ok(new { ok = true, items = Array.Empty<object>() });

            var letras = await GetLetrasForPayloadAsync(db, productoId, tenantId);
            return Ok(new { ok = true, items = letras });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al obtener letras de programación");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error interno" });
        }
    }

    // POST upsert-meta: registra el historial de costo y despues actualiza la meta del producto.
    [HttpPost("upsert-meta")]
    public async Task<IActionResult> UpsertMeta([FromBody] System.Text.Json.JsonElement body)
    {
        try
        {
            // A missing or non-numeric field falls back to 0 here, so the positivity check below
            // rejects it; for example, "proveedorID":"12" as a string becomes 0.
            long proveedorId = body.TryGetProperty("proveedorID", out var e1) && e1.TryGetInt64(out var prov) ? prov : 0;
            long productoId = body.TryGetProperty("productoID", out var e2) && e2.TryGetInt64(out var prod) ? prod : 0;
            double nuevoCosto = body.TryGetProperty("nuevoCosto", out var e3) && e3.TryGetDouble(out var costo) ? costo : 0.0;
            // An authenticated user's non-empty name wins; the body's usuarioGestor is used only
            // when there is no such name.
            string usuarioGestor   = User?.Identity is { IsAuthenticated: true, Name: { Length: > 0 } nombreUsuario }
                ? nombreUsuario
                : (body.TryGetProperty("usuarioGestor", out var eu) ? (eu.GetString() ?? "").Trim() : "");
            string referenciaPago  = body.TryGetProperty("referenciaPago", out var erp) ? (erp.GetString() ?? "").Trim() : "";
            string comentarioComp  = body.TryGetProperty("comentarioCompra", out var ecc) ? (ecc.GetString() ?? "").Trim() : "";
            // Only a JSON number is accepted: "tipoCambioAplicado":"17.5" as a string leaves the
            // rate null instead of failing the request.
            double? tcaNum = (body.TryGetProperty("tipoCambioAplicado", out var etc) && etc.ValueKind == System.Text.Json.JsonValueKind.Number && etc.TryGetDouble(out var tca)) ? tca : null;
            string moneda          = body.TryGetProperty("moneda", out var em) ? (em.GetString() ?? "").Trim() : "";
            string tipoOrigen      = body.TryGetProperty("tipoOrigen", out var eto) ? (eto.GetString() ?? "").Trim() : "";

            // A cost of zero passes, and so does a missing nuevoCosto, which has already defaulted
            // to 0.0; only negative costs are rejected.
            if (proveedorId <= 0 || productoId <= 0 || nuevoCosto < 0)
                return BadRequest(new { ok = false, error = "Parámetros inválidos" });
            if (!MonedaEsPesos(moneda))
                return BadRequest(new { ok = false, error = "El costo debe estar en pesos MXN." });

            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            var tenantId = await ResolveTenantFromProvIdAsync(db, proveedorId);
            if (tenantId <= 0) return NotFound(new { ok = false, error = "Proveedor sin empresa asociada" });

            // Read before any write, so this is the cost as it stood before this request; passing
            // null as the last argument lets the helper use its default for that parameter.
            var costoAnterior = await GetCostoAnteriorAsync(db, productoId, tenantId, null);
            // Primero registrar en historial (necesita valores actuales), DESPUÉS actualizar meta.
            await RegistrarHistorialCostoAsync(db, tenantId, productoId, nuevoCosto, usuarioGestor);
            await UpsertMetaYHistAsync(db, tenantId, productoId, nuevoCosto, costoAnterior, referenciaPago, comentarioComp, tcaNum, moneda, tipoOrigen);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al guardar meta");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error interno" });
        }
    }

    // POST sucursales: crea la sucursal del proveedor o, si trae idSucursal, la actualiza.
    [HttpPost("sucursales")]
    public async Task<IActionResult> GuardarSucursal([FromBody] System.Text.Json.JsonElement body)
    {
        try
        {
            string nombre = body.TryGetProperty("nombre", out var en) ? (en.GetString() ?? "").Trim() : "";
            if (string.IsNullOrWhiteSpace(nombre))
                return BadRequest(new { ok = false, error = "El nombre de la sucursal es obligatorio." });
            // Longer names are cut rather than rejected; a 120-character name keeps its first 100
            // characters.
            if (nombre.Length > 100)
                nombre = nombre.Substring(0, 100);

            int idSucursal = 0;
            // Only a numeric idSucursal counts; a string or absent value leaves 0, and the request
            // then creates a new branch instead of updating.
            if (body.TryGetProperty("idSucursal", out var es) && es.ValueKind == System.Text.Json.JsonValueKind.Number)
                es.TryGetInt32(out idSucursal);

            long? idProveedor = null;
            // The supplier id must be a JSON number greater than zero; anything else ends in the
            // "Proveedor inválido." response.
            if (body.TryGetProperty("idProveedor", out var ep) && ep.ValueKind == System.Text.Json.JsonValueKind.Number
                && ep.TryGetInt64(out var prov) && prov > 0)
                idProveedor = prov;
            if (!idProveedor.HasValue)
                return BadRequest(new { ok = false, error = "Proveedor inválido." });

            using var db = new SqlConnection(_connectionString);
            // Existence is checked before either write so an unknown supplier gets 400 rather than
            // a database error.
            if (!await ExisteProveedorAsync(db, idProveedor.Value))
                return BadRequest(new { ok = false, error = "El proveedor no existe." });

            if (idSucursal > 0)
            {
                // Zero affected rows means no branch with that id was updated, which is reported
                // as 404.
                if (await ActualizarSucursalAsync(db, idSucursal, nombre, idProveedor) == 0)
                    return NotFound(new { ok = false, error = "Sucursal no encontrada." });
            }
            else
            {
                // The new id replaces 0 so the response below returns the id of the created
                // branch; the creator is the identity name or an empty string.
                idSucursal = await InsertarSucursalAsync(db, nombre, idProveedor, User?.Identity?.Name ?? "");
            }

            return Ok(new { ok = true, idSucursal, mensaje = "Sucursal guardada." });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al guardar sucursal");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error interno" });
        }
    }

    /// <summary>
    /// Intenta escribir el XML del proveedor en la carpeta compartida con el ERP.
    /// Best-effort: cualquier excepción se loguea y se traga.
    /// Se escribe con Encoding.UTF8 sin BOM.
    /// </summary>
    private async Task EscribirXmlEnCarpetaLorlerelAsync(SqlConnection db, string uuid, string xml)
    {
        // Blank content or UUID is a silent no-op, with no log entry.
        if (string.IsNullOrWhiteSpace(xml) || string.IsNullOrWhiteSpace(uuid))
            return;

        // The file name comes only from TryUuidArchivo; if it rejects the UUID, a warning is
        // logged and nothing is written.
        if (!TryUuidArchivo(uuid, out var nombreArchivo))
        {
            _logger.LogWarning("UUID no válido para nombre de archivo XML: {Uuid}", uuid);
            return;
        }

        try
        {
            var carpeta = await ResolverCarpetaLorlerelRecibidos(db);
            // An empty configured folder ends the method without writing or logging.
            if (string.IsNullOrWhiteSpace(carpeta))
                return;

            // CreateDirectory does nothing when the folder already exists, so repeated calls are
            // fine.
            Directory.CreateDirectory(carpeta);
            var ruta = Path.Combine(carpeta, nombreArchivo);
            // WriteAllTextAsync replaces any existing file of the same name, so resending a UUID
            // overwrites its earlier XML.
            await System.IO.File.WriteAllTextAsync(ruta, xml, new UTF8Encoding(false), default);
            _logger.LogInformation("XML escrito en {Ruta}", ruta);
        }
        catch (Exception ex)
        {
            // The failure is only logged; the caller gets no signal, so the surrounding operation
            // continues as if the write had succeeded.
            _logger.LogWarning(ex, "No se pudo escribir el XML del UUID {Uuid}", uuid);
        }
    }
}
