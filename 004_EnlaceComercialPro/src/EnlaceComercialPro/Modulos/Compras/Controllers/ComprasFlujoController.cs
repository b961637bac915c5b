/*
 * Serves the purchasing screens over HTTP. It forwards supplier CFDI XML to the accounting bridge
 * and then stores the XML, answers supplier and product lookups, and keeps each supplier's price
 * list as a current row plus an append-only history. Every database action takes the connection
 * string from the accessor, opens its own SqlConnection for that request and answers 503 when no
 * string is configured. Lookups run named stored procedures and shape their rows into anonymous
 * JSON objects with an ok flag, while writes use parameterized inline SQL. Saving a price always
 * resolves the product through a stored procedure before it touches the master or history tables,
 * and failures come back as ok=false with the exception message.
 */
using System.Data;
using System.Net.Http.Json;
using System.Text.Json;
using System.Xml;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Productos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Flujo de compras — ingestión del CFDI: cargar XML, poblar maestros (proveedor),
/// listar recibidos y acciones pendientes. La homologación de conceptos + generación de la
/// orden de compra (MovimientoCompra) y el CxP vendrán en las etapas siguientes.
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    private readonly IConnectionStringAccessor _csAccessor;
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ILogger<ComprasFlujoController> _logger;
    private static readonly System.Text.RegularExpressions.Regex _opTokenRx = new("^[A-Za-z0-9_-]{1,64}$");

    /// <summary>
    /// Keeps the injected accessor, bridge factory and logger and caches nothing else, so each
    /// action reads the connection string again when it runs.
    /// </summary>
    public ComprasFlujoController(
        IConnectionStringAccessor csAccessor,
        BridgeHttpClientFactory bridgeFactory,
        ILogger<ComprasFlujoController> logger)
    {
        _csAccessor = csAccessor;
        _bridgeFactory = bridgeFactory;
        _logger = logger;
    }

    // =====================================================================
    //  POST /api/compras-flujo/cargar-xml  — la pieza clave: XML→Finanzas→Maestros
    // =====================================================================

    /// <summary>Carga un CFDI 4.0 (XML): FinLedger → maestros (proveedor + bóveda) → + recibido en el Add (anti-espejeo + SAT) → ADD crea el MovimientoCompra.</summary>
    [HttpPost("cargar-xml")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CargarXml([FromBody] JsonElement body)
    {
        // Only a JSON string counts as the XML. A missing property, a number or a null all become
        // null and stop at the 400 below, before any call to the bridge.
        var xml = body.TryGetProperty("xml", out var px) && px.ValueKind == JsonValueKind.String ? px.GetString() : null;
        if (string.IsNullOrWhiteSpace(xml))
            return BadRequest(new { ok = false, mensaje = "Falta el XML del CFDI." });

        // The whole original body is forwarded, not just the xml field, so any extra properties
        // the client sends reach the bridge unchanged. The label appears only in error messages
        // and logs.
        var result = await ProxyAlBridge("/api/finanzas/cargar-xml", body,
            "cargar CFDI de compra (extraigo razón social + RFC, busco o doy de alta el proveedor, bóveda, conceptos + recibido en el Add y CxP)");
        // This call is not awaited, so the response returns without waiting for the XML to be
        // stored. PersistirXmlSiPresente catches and logs its own failures, so a storage problem
        // never changes what the caller receives.
        _ = PersistirXmlSiPresente(body, result, esPago: false);
        return result;
    }

    /// <summary>Da de alta el recibido en la base de trabajo de la empresa (OP8) y, si quedó
    /// TimbradoOk en el Add, registra el CFDI de compra en FinLedger. Devuelve (ok, respaldado, udocumento).</summary>
    private async Task<(bool Ok, bool Respaldado, string Udocumento)> SubirCfdiRecibidoAlAdd(string xml, string? rfcReceptor)
    {
        // An explicit receptor RFC wins. Only when it is blank is the RFC read from the XML's
        // Receptor element, which is matched by local name so that any namespace prefix works.
        var rfcDest = (rfcReceptor ?? "").Trim().ToUpperInvariant();
        if (rfcDest.Length == 0)
        {
            try
            {
                // Setting XmlResolver to null stops the parser from fetching external resources
                // named in the document. A parse failure is swallowed and leaves rfcDest empty for
                // the alta call to handle.
                var doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(xml);
                var rec = (XmlElement?)doc.SelectSingleNode("//*[local-name()='Receptor']");
                if (rec != null) rfcDest = rec.GetAttribute("Rfc").Trim().ToUpperInvariant();
            }
            catch { /* XML inválido: no bloquea, falla después */ }
        }

        // Any exception from the alta ends with Ok=false and an empty document. A non-positive
        // opId also ends with Ok=false, but it keeps whatever document identifier came back.
        long opId;
        string udoc;
        try
        {
            (opId, udoc) = await AltaRecibidoUniversal.DarDeAltaAsync(xml, rfcDest, opToken: null);
            if (opId <= 0)
                return (false, false, udoc);
        }
        catch (InvalidOperationException)
        {
            // Sin opToken no hay destino (receptor10 no es el desarrollo) o el token venció → omite, no bloquea.
            return (false, false, "");
        }
        catch
        {
            return (false, false, "");   // nunca bloquear la carga del lado empresa por el alta (histórico u otro fallo)
        }

        try
        {
            // El bridge ya escribió el CFDI de compra en FinLedger (fuente ÚNICA);
            // AltaRecibidoUniversal leyó ese mismo registro y me dice si existe. Aquí NO se vuelve a insertar.
            var csEm = _bridgeFactory.ApiKey == null ? null : _csAccessor.GetConexionIBC();
            // Without a bridge API key or a connection string there is nothing to check. Because
            // opId is already positive here, the result is Ok=true, Respaldado=false and the udoc.
            if (string.IsNullOrEmpty(csEm)) return (opId > 0, false, udoc);
            // This is a separate connection from any the bridge used; it is opened only to confirm
            // or complete the FinLedger row.
            using var dbEm = new SqlConnection(csEm);
            await dbEm.OpenAsync();
            // ¿FinLedger ya tiene el CFDI? (el espejo del XML lo insertó/actualizó el Add del alta)
            var uuid = C.UuidDe(xml);
            int cnt;
            // Counts the rows for this UUID under module COMPRAS and company E02. Zero means the
            // row is not there yet.
            await using (var q = new Microsoft.Data.SqlClient.SqlCommand("SELECT COUNT(*) FROM dbo.FinLedgerCfdi WHERE ModuloId=N'COMPRAS' AND EmpresaId=N'E02' AND Uuid=@u", dbEm))
            {
                q.Parameters.Add("@u", System.Data.SqlDbType.NVarChar).Value = uuid;
                cnt = Convert.ToInt32(await q.ExecuteScalarAsync());
            }
            // When the row is missing, builds the purchase payload from the XML with 0 as its
            // numeric id plus the udoc, and registers it. The count is then treated as 1, so the
            // result reports Ok and Respaldado as true.
            if (cnt == 0)
            {
                // Cinturón: el bridge construyó el payload FinLedger pero no insertó: lo registro app-side.
                var pay = C.ConstruirPayloadCompra(xml, 0L, udoc);
                await RegistrarCfdiSiNoExiste(dbEm, pay);
                cnt = 1;
            }
            // Ok and Respaldado always carry the same value on this path: both are true once the
            // CFDI row exists or has just been registered.
            return (cnt > 0, cnt > 0, udoc);
        }
        catch
        {
            return (false, false, "");       // nunca bloquea la carga del XML (el Add ya quedó)
        }
    }

    /// <summary>Alta del proveedor del nuevo software (espejado al Add por Finanzas) → (opId, clave).</summary>
    private async Task<(long ProveedorOpId, string Clave)> AltaProveedorEnBridge(string nombre, string? rfc, string? regimen, string? cp)
    {
        // The HttpClient is disposed when the method returns; every call creates a fresh one from
        // the factory.
        using var client = _bridgeFactory.CreateBridgeClient();
        var p = new EnlaceSuite.Shared.Contracts.OLEPro.CreateSupplierOlePayload
        { Nombre = nombre, Rfc = rfc, RegimenFiscal = regimen, Cp = cp };
        var resp = await client.PostAsJsonAsync("/api/finanzas/alta-proveedor", p);
        // A non-success status throws HttpRequestException, which propagates to the caller, so
        // only successful replies are parsed.
        resp.EnsureSuccessStatusCode();
        var r = await resp.Content.ReadFromJsonAsync<JsonElement>();
        // Missing or wrong-typed fields do not throw. The id falls back to 0 and the clave to an
        // empty string, so callers must read 0 as "no supplier created".
        long opId = r.TryGetProperty("proveedorOpParametro", out var op) && op.ValueKind == JsonValueKind.Number ? op.GetInt64() : 0L;
        string clave = r.TryGetProperty("clave", out var cl) && cl.ValueKind == JsonValueKind.String ? (cl.GetString() ?? "") : "";
        return (opId, clave);
    }

    /// <summary>App-side (idempotente): registra el CFDI de compra en FinLedgerCfdi si la carga lo aplicó en el Add.</summary>
    private async Task RegistrarCfdiSiNoExiste(SqlConnection db, CfdiPayload cfdi)
    {
        // A thin pass-through to AltaRecibidoUniversal, which holds the registration logic; the
        // connection stays owned by the caller.
        await AltaRecibidoUniversal.RegistrarCfdiSiNoExiste(db, cfdi);
    }

    /// <summary>Crea un CFD mínimo en Documento/MovimientoDocumento paralelo a un OP31 (mientras Caminhos
    /// no expone el CFDIDocumento del Add), con tipoDoc=10·Compra para que el dashboard lo clasifique como recibido.</summary>
    private async Task CrearDocDocumentCFD(SqlConnection db, long docId, CfdiPayload c)
    {
        // Delegates entirely to AltaRecibidoUniversal with the same open connection, document id
        // and payload.
        await AltaRecibidoUniversal.CrearDocDocumentCFD(db, docId, c);
    }

    /// <summary>Clave STP→nombre desde el catálogo (REGLA 2); si falta, el bridge la entrega cruda (REGLA 4).</summary>
    private static string Denorm(Dictionary<string, string> cat, string? code)
    {
        // A null or blank code returns an empty string. Example: if the catalog maps key "A" to
        // "Nombre", the input " A " becomes "A — Nombre". A key that is not in the catalog comes
        // back trimmed, without a name.
        var k = (code ?? "").Trim();
        if (k.Length == 0) return k;
        return cat.TryGetValue(k, out var n) ? $"{k} — {n}" : k;
    }

    // Catálogo Compras → Catálogo de Precios (SP dedicado), la lista-fuente para cotizar/comprar. Requiere Compras.CatalogoPrecios.
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.CatalogoPrecios")]
    [HttpGet("catalogo-precios-datos")]
    public async Task<IActionResult> CatalogoPreciosDatos(string? q = null)
    {
        // A null q reaches the procedure as an empty string after trimming; what an empty filter
        // lists is decided inside sp_Compras_CatalogoPrecios_Listar_v1.
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });
        try
        {
            using var db = new SqlConnection(cs); await db.OpenAsync();
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_CatalogoPrecios_Listar_v1",
                new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = (q ?? "").Trim() });
            // Column names map directly to the JSON property names the screen reads, so renaming a
            // column in the procedure needs a matching change here.
            var items = dt.AsEnumerable().Select(r => new
            {
                clave = C.S(r, "Clave_Moafinet012"), nombre = C.S(r, "Nombre028"),
                unidad = C.S(r, "UnidadBase_Moafinet020"), ultimoCosto = C.Dec(r, "UltimoCosto"),
                ultimoCompraFecha = C.S(r, "UltimoCompraFecha"), ultimoMov = C.S(r, "UltimoMovimiento"),
                ultimoProveedorId = C.Lng(r, "UltimoProveedorId"), ultimoProveedor = C.S(r, "UltimoProveedor"),
                productoId = C.S(r, "ProductoId"), claveSat = C.S(r, "ClaveSat"),
                mejorPrecio = C.Nzd(r, "MejorPrecio"), mejorProveedorId = C.Lng(r, "MejorProveedorId"), mejorProveedor = C.S(r, "MejorProveedor"),
                mejorPreciosFecha = C.S(r, "MejorPreciosFecha")
            });
            return Ok(new { ok = true, items });
        }
        catch (Exception ex) { _logger.LogError(ex, "CatalogoPreciosDatos falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
    }

    /// <summary>
    /// Guarded by the same permission as the catalog. A productoId or proveedorId of 0 is passed
    /// through as 0, and how 0 is treated is up to sp_Compras_HistorialPrecios_Listar_v1.
    /// </summary>
    [RequiresPermission("ComprasFlujo.CatalogoPrecios")]
    [HttpGet("historial-precios")]
    public async Task<IActionResult> HistorialPrecios(long productoId = 0, long proveedorId = 0)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        try
        {
            using var db = new SqlConnection(cs); await db.OpenAsync();
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_HistorialPrecios_Listar_v1",
                new SqlParameter("@ProductoId", SqlDbType.BigInt) { Value = productoId },
                new SqlParameter("@ProveedorId", SqlDbType.BigInt) { Value = proveedorId });
            var items = dt.AsEnumerable().Select(r => new
            {
                fecha = C.S(r, "Fecha"), producto = C.S(r, "Producto"), proveedor = C.S(r, "Proveedor"),
                precio = C.Dec(r, "Precio"), precioPrev = C.Nzd(r, "PrecioPrev"), moneda = C.S(r, "Moneda"),
                vigencia = C.S(r, "Vigencia"), fuente = C.S(r, "Fuente"),
            });
            return Ok(new { ok = true, items });
        }
        catch (Exception ex) { _logger.LogError(ex, "HistorialPrecios falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
    }

    // ============================================================
    //  MARCAR PROVEEDOR PREFERIDO. Persiste en CCProveedoresProducto.EsPreferido (1/0),
    //  que es la misma bandera que lee el Comparador de precios y el popup de skus.
    //  Auto-crea la fila si todavía no existe (proveedor asignado sin precio capturado).
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.CatalogoPrecios")]
    [HttpPost("marcar-preferido"), ValidateAntiForgeryToken]
    public async Task<IActionResult> MarcarPreferido([FromBody] JsonElement body)
    {
        // The ids accept only JSON numbers. A string such as "12" falls back to 0 and is rejected
        // by the check below.
        long supplierId = body.TryGetProperty("supplierId", out var s) && s.ValueKind == JsonValueKind.Number ? s.GetInt64() : 0;
        long productoId = body.TryGetProperty("productoId", out var d) && d.ValueKind == JsonValueKind.Number ? d.GetInt64() : 0;
        bool preferido = false;
        // El parseo explícito soporta true / false, 0 / 1 y "true" / "1".
        if (body.TryGetProperty("preferido", out var prefEl))
        {
            // Examples: true gives true, 0 gives false, 2 gives true, "1" gives true, "yes" gives
            // false, and null or an object gives false. GetInt32 throws for a fractional number
            // such as 0.5.
            preferido = prefEl.ValueKind switch
            {
                JsonValueKind.True  => true,
                JsonValueKind.False => false,
                JsonValueKind.Number => prefEl.GetInt32() != 0,
                JsonValueKind.String => prefEl.GetString() is "1" or "true" or "True",
                _ => false,
            };
        }
        // This check runs after preferido is parsed, so an absent or unrecognized flag never
        // causes a 400 on its own; only missing ids do.
        if (supplierId <= 0 || productoId <= 0) return BadRequest(new { ok = false, mensaje = "Falta SupplierId o ProductoId." });

        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        // Si se marca uno como preferido, desmarcar cualquier otro del mismo producto (regla editorial:
        // solo un preferido por producto). Después aplicar el preferido y auto-crear si no existe.
        await using (var dl = new SqlCommand("UPDATE dbo.CCProveedoresProducto SET EsPreferido=0 WHERE ProductoId=@p", db))
        { dl.Parameters.Add("@p", SqlDbType.BigInt).Value = productoId; await dl.ExecuteNonQueryAsync(); }

        // Asegurar que la relación existe (auto-crear vacía si todavía no se cotiza).
        await using (var up = new SqlCommand(@"
IF NOT EXISTS (SELECT 1 FROM dbo.CCProveedoresProducto WHERE SupplierId=@s AND ProductoId=@p)
    INSERT INTO dbo.CCProveedoresProducto (SupplierId, ProductoId) VALUES (@s, @p);
UPDATE dbo.CCProveedoresProducto SET EsPreferido=@f WHERE SupplierId=@s AND ProductoId=@p", db))
        {
            // The IF NOT EXISTS/INSERT and the UPDATE go out as one batch, so the row exists
            // before its flag is set. A newly created row gets only SupplierId and ProductoId, and
            // its other columns take the table defaults.
            up.Parameters.Add("@s", SqlDbType.BigInt).Value = supplierId;
            up.Parameters.Add("@p", SqlDbType.BigInt).Value = productoId;
            up.Parameters.Add("@f", SqlDbType.Bit).Value    = preferido ? 1 : 0;
            await up.ExecuteNonQueryAsync();
        }
        // Echoes the parsed values so the client can confirm how its flag was read.
        return Ok(new { ok = true, supplierId, productoId, preferido });
    }

    // ============================================================
    //  AUTOCOMPLETE BD — proveedores y productos para los campos Modal 1.
    //  Solo lectura desde PruebaEsquemaNuevo (COMERCIAL.CCPROVEEDOR / CPPRODUCTOS).
    // ============================================================
    [HttpGet("proveedores")]
    public async Task<IActionResult> Proveedores(string? q = null, bool todos = false)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs))
            return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        // A null q becomes an empty term, and whitespace alone counts as empty.
        var term = (q ?? "").Trim();
        // Todos=1 → traer todos los activos (para el dropdown completo de Modal 1: "de esta lista te
        // elegiré"). Sin q y sin Todos → vacío. Con q → LIKE incluyendo que CORREO contenga el término.
        if (!todos && string.IsNullOrWhiteSpace(term))
            return Ok(new { ok = true, items = Array.Empty<object>() });

        try
        {
            using var db = new SqlConnection(cs); await db.OpenAsync();
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_Proveedores_Buscar_v1",
                new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = term },
                new SqlParameter("@Todos", SqlDbType.Bit) { Value = todos ? 1 : 0 },
                new SqlParameter("@Top", SqlDbType.Int) { Value = todos ? 1000 : 25 });
            var items = dt.AsEnumerable().Select(r => new
            {
                id = C.Lng(r, "SupplierId"), clave = C.S(r, "CLAVE_Com026"), nombre = C.S(r, "NOMBRE_Com026"),
                rfc = C.S(r, "RFC_Com026"), credito = C.S(r, "DiasCredito_Com026")
            });
            return Ok(new { ok = true, items });
        }
        catch (Exception ex) { _logger.LogError(ex, "Proveedores SP falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
    }

    [HttpGet("productos")]
    public async Task<IActionResult> Productos(string? q = null, long proveedorId = 0)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs))
            return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        try
        {
            // Unlike Proveedores, an empty q is not short-circuited. The procedure is always
            // called, capped at 25 rows, and a proveedorId of 0 is passed as is.
            using var db = new SqlConnection(cs); await db.OpenAsync();
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_Productos_Buscar_v1",
                new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = (q ?? "").Trim() },
                new SqlParameter("@ProveedorId", SqlDbType.BigInt) { Value = proveedorId },
                new SqlParameter("@Top", SqlDbType.Int) { Value = 25 });
            var items = dt.AsEnumerable().Select(r => new
            {
                productoId = C.Lng(r, "ProductoId"), clave = C.S(r, "Clave_Moafinet012"),
                nombre = C.S(r, "Nombre028"), unidad = C.S(r, "UnidadBase_Moafinet020"),
                claveSat = C.S(r, "Clave_SAT"), unidadSat = C.S(r, "Unidad_SAT"),
                tasaIVA = C.Dec(r, "Tasa_IVA"), ultimoProveedorId = C.Lng(r, "UltimoProveedorId"),
                ultimoProveedor = C.Str(r, "UltimoProveedor"), ultimoPrecio = C.Nzd(r, "UltimoPrecio"), ultimoFecha = C.Str(r, "UltimoPrecioFecha"),
                fuente = C.S(r, "Fuente")
            });
            return Ok(new { ok = true, items });
        }
        catch (Exception ex) { _logger.LogError(ex, "Productos SP falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
    }

    /// <summary>Highlights "Compras frecuentes" del proveedor seleccionado: productos que SÍ le hemos
    /// comprado, ordenados por última compra DESC. Subagrupado por SKU (CLAVE_Moafinet012), tomando
    /// el último renglón comprado de cada SKU. Si el proveedor nunca se compró nada, regresa vacío.</summary>
    [HttpGet("productos-frecuentes-compra")]
    public async Task<IActionResult> ProductosFrecuentesCompra(long proveedorId = 0, string? q = null)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs))
            return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });
        // A missing or non-positive supplier returns an empty list with fuente "sin-proveedor"
        // without opening the database.
        if (proveedorId <= 0)
            return Ok(new { ok = true, items = Array.Empty<object>(), fuente = "sin-proveedor" });

        // Vía SP — @Q = texto de búsqueda (q sobre producto y SKU) aterrizado en C# (ParsearParaSP); null = sin filtro.
        var pCom = C.ParsearParaSP(q);

        try
        {
            using var db = new SqlConnection(cs); await db.OpenAsync();
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_ProductosFrecuentesProveedor_v1",
                new SqlParameter("@ProveedorId", SqlDbType.BigInt) { Value = proveedorId },
                new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = pCom.ValueOrDBNull() });
            // Only a non-empty result returns here. Zero rows and a failed query both fall through
            // to the empty fallback, and the fuente field tells the client which path answered.
            if (dt.Rows.Count > 0)
            {
                // Every row is labeled fuente "compra" with esPreferido false, whatever the row
                // itself holds.
                var itemsCom = dt.AsEnumerable().Select(r => new
                {
                    productoId = C.Lng(r, "ProductoId"), clave = C.Str(r, "Clave_Moafinet012"),
                    nombre = C.Str(r, "Nombre028"), unidad = C.Str(r, "UnidadBase_Moafinet020"),
                    claveSat = C.Str(r, "Clave_SAT"), unidadSat = C.Str(r, "Unidad_SAT"),
                    tasaIVA = C.Dec(r, "Tasa_IVA"),
                    ultimoProveedorId = C.Lng(r, "UltimoProveedorId"), ultimoProveedor = C.Str(r, "UltimoProveedor"),
                    ultimoPrecio = C.Nzd(r, "UltimoPrecio"), ultimoFecha = C.Str(r, "UltimoPrecioFecha"),
                    fuente = "compra", esPreferido = false
                });
                return Ok(new { ok = true, items = itemsCom, fuente = "compra-historica" });
            }
        }
        catch (Exception exh)
        {
            // Logged as a warning rather than an error because the endpoint still answers, with
            // the empty fallback below.
            _logger.LogWarning(exh, "ProductosFrecuentesCompra historial falló, caigo a preferidos");
        }

        // Fallback vacío: el proveedor nunca se compró nada y CCProveedoresProducto.EsPreferido dejó de poblarse (la
        // pantalla "Lista de precios de proveedor" ya no lo usa). Si quieres resaltar productos, marca precios.
        return Ok(new { ok = true, items = Array.Empty<object>(), fuente = "vacio" });
    }

    // Opciones de Compras — reglas del flujo (los defaults los aplican SQL/SDK).
    private static bool MonedaEsPesos(string? moneda)
    {
        // Trims and upper-cases first, then removes "$" and "PESO". Examples: "mxn" becomes "MXN"
        // and returns true; "$MXN" becomes "MXN" and returns true; "M.N." returns true; "USD"
        // returns false; null or blank returns true. Trimming happens before the removal, so "$
        // MXN" leaves " MXN" with a leading space and returns false.
        var m = (moneda ?? "").Trim().ToUpperInvariant().Replace("$", "").Replace("PESO", "");
        return m.Length == 0 || m.StartsWith("MXN", StringComparison.Ordinal) || m.StartsWith("MN", StringComparison.Ordinal)
            || m.StartsWith("M.N", StringComparison.Ordinal) || m.StartsWith("M.X", StringComparison.Ordinal) || m.StartsWith("MEX", StringComparison.Ordinal);
    }

    // ============================================================
    //  GUARDAR PRECIO DE PROVEEDOR — usado por el flujo Ordenar (Modal 2)
    //  Maestro: CCProveedoresProducto (1 SKU props × proveedor). Histórico: CCProveedoresProductoHistorial.
    //  Acepta filas de catálogo nativo (ProductoId) y filas XML (FilaXmlId) — al guardar una fila XML se vincula a la fila nativa.
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.PreciosProveedor", "ComprasFlujo.GenerarOC")]
    [HttpPost("guardar-precio-proveedor")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> GuardarPrecioProveedor([FromBody] JsonElement body)
    {
        long supplierId = body.TryGetProperty("supplierId", out var s) && s.ValueKind == JsonValueKind.Number ? s.GetInt64() : 0;
        long productoId = body.TryGetProperty("productoId", out var d) && d.ValueKind == JsonValueKind.Number ? d.GetInt64() : 0;
        long filaXmlId  = body.TryGetProperty("filaXmlId",  out var fx) && fx.ValueKind == JsonValueKind.Number ? fx.GetInt64() : 0;
        // Besides the supplier, either a catalog product or an XML row is enough; the only 400
        // here is when both of those ids are 0.
        if (supplierId <= 0 || (productoId <= 0 && filaXmlId <= 0))
            return BadRequest(new { ok = false, mensaje = "Falta SupplierId y un ProductoId o FilaXmlId." });

        // Missing fields get defaults: price 0, empty vigencia and moneda, unidad "PIEZA", and
        // null for the previous price and the minimum. A unidad that is present but empty stays
        // empty here and becomes "PIEZA" only in the history insert.
        decimal precio = body.TryGetProperty("precio", out var p) && p.ValueKind == JsonValueKind.Number ? p.GetDecimal() : 0m;
        decimal? precioPrev = body.TryGetProperty("precioPrev", out var pv) && pv.ValueKind == JsonValueKind.Number ? pv.GetDecimal() : null;
        string vigencia = body.TryGetProperty("vigencia", out var vg) && vg.ValueKind == JsonValueKind.String ? (vg.GetString() ?? "") : "";
        string unidad = body.TryGetProperty("unidad", out var u) && u.ValueKind == JsonValueKind.String ? (u.GetString() ?? "") : "PIEZA";
        decimal? minimo = body.TryGetProperty("minimo", out var mn) && mn.ValueKind == JsonValueKind.Number ? mn.GetDecimal() : null;
        string moneda = body.TryGetProperty("moneda", out var mo) && mo.ValueKind == JsonValueKind.String ? (mo.GetString() ?? "") : "";

        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });
        try
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            // Primero el DAL vía SP dedicado (auto-crea el producto si el XML lo trajo sin cruzar) y lee la fuente actual
            // (SupplierProp manda: si el precio fue fijado en el maestro, no se sobrescribe desde el XML).
            using var dtR = await C.EjecutarTablaAsync(db, "sp_Compras_ResolverProductoDesdeFilaXml_v1",
                new SqlParameter("@SupplierId", SqlDbType.BigInt) { Value = supplierId },
                new SqlParameter("@FilaXmlId", SqlDbType.BigInt) { Value = filaXmlId });
            // An empty result means the resolver could neither find nor create the product. This
            // is reported as 500 before anything is written.
            if (dtR.Rows.Count == 0) return StatusCode(500, new { ok = false, mensaje = "No se pudo resolver/crear el producto." });
            var rr = dtR.Rows[0];
            // From here on productoId holds the resolver's value, replacing the one from the body,
            // and every later write uses it.
            productoId = (long)rr["ProductoId"];
            var cveProducto = (string)rr["CveProducto"];
            var nomProducto = (string)rr["Nombre"];
            var origenProducto = (string)rr["Origen"];
            var fuenteAntes = (string)rr["FuenteActual"];
            var precioActual = C.Dec(rr, "PrecioActual");
            var vigenciaActual = C.S(rr, "VigenciaActual");
            var unidadActual = C.S(rr, "UnidadActual");
            var minimoActual = C.Nzd(rr, "MinimoActual");
            var monedaActual = C.S(rr, "MonedaActual");

            // A price of 0 or less, or a blank vigencia, marks the request as a silent skip. The
            // master row and the XML row are left alone, but the history insert below still runs.
            bool skipSilencioso = precio <= 0 || string.IsNullOrWhiteSpace(vigencia);

            // Guard append-only: si el precio que llega es IDÉNTICO al que ya está guardado en el maestro/historial,
            // NO duplicamos — reportamos skipped y devolvemos el precio vigente. Solo cotizaciones NUEVAS o con cambio real.
            if (!skipSilencioso && precioActual > 0 &&
                precioActual == precio &&
                string.Equals((vigenciaActual ?? "").Trim(), vigencia.Trim(), StringComparison.OrdinalIgnoreCase))
            {
                // Decimals compare by value and vigencia is compared trimmed and
                // case-insensitively, so a stored 12.50 and a request of 12.5 with the same
                // vigencia in different case count as identical. Such a request returns here
                // without any write, history included.
                return Ok(new { ok = true, skipped = true, razon = "precio-igual-a-vigente", fuent = fuenteAntes,
                    precioVigente = new { precio = precioActual, vigencia = vigenciaActual, unidad = unidadActual, minimo = minimoActual, moneda = monedaActual } });
            }

            // SupplierProp manda: si YA fue fijado por humano (SupplierProp), al auto-capturar una fila XML se registra un
            // avance pero NO se sobrescribe el precio del maestro. La pantalla puede FORZARLO (forzarSobrescribir=true)
            // —"Guardar y enviar": el humano eligió ese precio a sabiendas (ej. "voy a tomar este")— y también cuando el
            // cambio es por edición manual (FuenteActual!='XML', incl. filas sin precio NatProp) cuando el usuario confirma.
            bool fijadoPorHumano = string.Equals(fuenteAntes, "SupplierProp", StringComparison.OrdinalIgnoreCase);
            // Only JSON true or a non-zero integer forces the overwrite; the string "true" does
            // not.
            bool forzarSobrescribir = body.TryGetProperty("forzarSobrescribir", out var fo)
                && (fo.ValueKind == JsonValueKind.True || (fo.ValueKind == JsonValueKind.Number && fo.GetInt32() != 0));
            // Traced by the code: with FuenteActual "SupplierProp", filaXmlId 0 and no force, the
            // price is protected and nothing is overwritten. The same request with a positive
            // filaXmlId, or with force, is written.
            bool protegido = fijadoPorHumano && filaXmlId <= 0 && !forzarSobrescribir;

            if (!skipSilencioso && !protegido)
            {
                // The decimals are converted to double for the repository call. The origin here is
                // always "Cotizacion", even for XML rows, while the history row below records
                // "Xml" for them.
                await UpsertMetaYHistAsync(db, supplierId, productoId, (double)precio, (double?)precioPrev, vigencia, unidad, (double?)minimo, moneda, origen: "Cotizacion");

                // Si la fila vino del XML, marcarla como VinculadoASku — el refresh ya la reconoce como cotizada aunque la
                // clave de proveedor no exista aún en el catálogo.
                if (filaXmlId > 0)
                {
                    await using var updFila = new SqlCommand(@"UPDATE dbo.CCProveedoresProductoXml SET Estado='VinculadoASku', ProductoId=@p WHERE Id=@x", db);
                    updFila.Parameters.Add("@p", SqlDbType.BigInt).Value = productoId;
                    updFila.Parameters.Add("@x", SqlDbType.BigInt).Value = filaXmlId;
                    await updFila.ExecuteNonQueryAsync();
                }
            }
            // El historial SIEMPRE se registra (aunque el precio se omita/ignore por ser fuente XML con guest cero): la cotización ya se hizo.
            await using (var hist = new SqlCommand("SELECT TOP 1 SkuPropiedad FROM [COMERCIAL].[CCPRODUCTOS] WHERE CPPRODUCTOSID=@p", db))
            {
                hist.Parameters.Add("@p", SqlDbType.BigInt).Value = productoId;
                // The SKU is looked up for the resolved product. A missing product or a null
                // column leaves sku null, which is stored as NULL in Clave_Moafinet012.
                var sku = await hist.ExecuteScalarAsync() as string;
                await using var histCmd = new SqlCommand("INSERT INTO [COMERCIAL].[CCPROVEEDORCCPRODUCTOSHISTORIAL] (ProductoId, SupplierId, Clave_Moafinet012, Nombre028, Precio, PrecioPrev, Vigencia, Unidad, Minimo, Moneda, Origen) VALUES (@p,@s,@k,@c,@pr,@pv,@v,@u,@m,@mo,@og)", db);
                histCmd.Parameters.Add("@p",  SqlDbType.BigInt).Value   = productoId;
                histCmd.Parameters.Add("@s",  SqlDbType.BigInt).Value   = supplierId;
                histCmd.Parameters.Add("@k",  SqlDbType.NVarChar, 18).Value = (object?)sku ?? DBNull.Value;
                histCmd.Parameters.Add("@c",  SqlDbType.NVarChar, 240).Value = (object?)nomProducto ?? DBNull.Value;
                histCmd.Parameters.Add("@pr", SqlDbType.Decimal).Value  = precio;
                histCmd.Parameters.Add("@pv", SqlDbType.Decimal).Value  = precioPrev.HasValue ? precioPrev.Value : DBNull.Value;
                // A vigencia that ParseVigencia cannot read is stored as NULL instead of failing
                // the insert.
                histCmd.Parameters.Add("@v",  SqlDbType.Date).Value     = ParseVigencia(vigencia) is DateTime vDt ? vDt : DBNull.Value;
                histCmd.Parameters.Add("@u",  SqlDbType.NVarChar, 24).Value = string.IsNullOrWhiteSpace(unidad) ? "PIEZA" : unidad;
                histCmd.Parameters.Add("@m",  SqlDbType.Decimal).Value  = minimo.HasValue ? minimo.Value : DBNull.Value;
                histCmd.Parameters.Add("@mo", SqlDbType.NVarChar, 16).Value = string.IsNullOrWhiteSpace(moneda) ? DBNull.Value : moneda;
                // Origen separates rows saved from an XML line from manual quotes; this differs
                // from the origin passed to the master upsert above.
                histCmd.Parameters.Add("@og", SqlDbType.NVarChar, 16).Value = filaXmlId > 0 ? "Xml" : "Cotizacion";
                await histCmd.ExecuteNonQueryAsync();
            }

            // skipped is true both for a silent skip and for a protected price, and fuentIgnorada
            // names SupplierProp only in the protected case. autoCreadoDesdeXml depends on the
            // resolver reporting Origen "XMLDB".
            return Ok(new { ok = true, productoId, claveProducto = cveProducto, productoNombre = nomProducto, autoCreadoDesdeXml = origenProducto == "XMLDB", skipped = skipSilencioso || protegido, fuentIgnorada = protegido ? "SupplierProp" : null });
        }
        catch (Exception ex)
        {
            // Any exception lands here, including a DBNull in a resolver column that is cast
            // directly, and the client gets a 500 with the message.
            _logger.LogError(ex, "GuardarPrecioProveedor falló");
            return StatusCode(500, new { ok = false, mensaje = ex.Message });
        }
    }

    /// <summary>UPSERT del meta actual + INSERT en histórico. Reemplaza las filas anteriores con UPDATE.</summary>
    private async Task UpsertMetaYHistAsync(SqlConnection db, long supplierId, long productoId, double precio, double? precioPrev, string? vigencia, string unidad, double? minimo, string? moneda, string origen)
    {
        // The caller has already converted the values to double. The storage and history rules
        // live in PreciosProveedorRepositorio, and the connection stays open and owned by the
        // caller.
        await PreciosProveedorRepositorio.GuardarPrecioProveedorAsync(db, supplierId, productoId, precio, precioPrev, vigencia, unidad, minimo, moneda, origen);
    }

    // ============================================================
    //  APRENDER PRECIOS DE LOS XML CARGADOS — sugerencias (NO automático).
    //  El usuario abre la lista de precios del proveedor → ve el botón
    //  "Aprender de mis XML (N)" → lo pulsa → aprendo los precios observados de
    //  sus CFDIs para los productos que NO tiene en su lista, marcados "⚠ de su XML".
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.Ordenes", "ComprasFlujo.PreciosProveedor")]
    [HttpPost("aprender-precios-cfdi")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> AprenderPreciosCfdi([FromBody] JsonElement body)
    {
        long supplierId = body.TryGetProperty("supplierId", out var s) && s.ValueKind == JsonValueKind.Number ? s.GetInt64() : 0;
        // Only a positive numeric supplierId passes; a string id counts as missing.
        if (supplierId <= 0) return BadRequest(new { ok = false, mensaje = "Falta supplierId." });

        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        using var db = new SqlConnection(cs);
        await db.OpenAsync();

        // 1) Productos que NO están ya en la lista del proveedor (los que sí están se respetan).
        var conceptos = new List<C.CfdiConcepto>();
        // Selects active products (Bandera031 = 1) that the supplier's latest history row does not
        // already cover. Each one becomes a concept with unit "PIEZA" and a null price, to be
        // filled in by the next steps.
        await using (var p = new SqlCommand(@"
SELECT p.CPPRODUCTOSID, p.Clave_Moafinet012 AS Clave, ISNULL(p.Nombre028,'') AS Nombre
FROM dbo.CPPRODUCTOS p WITH (NOLOCK)
WHERE p.Bandera031 = 1
  AND NOT EXISTS (SELECT 1 FROM [COMERCIAL].[CCPROVEEDORCCPRODUCTOSHISTORIAL] cph WITH (NOLOCK)
                  WHERE cph.SupplierId = @sup AND cph.ProductoId = p.CPPRODUCTOSID
                    AND cph.Fecha = (SELECT MAX(cph2.Fecha) FROM [COMERCIAL].[CCPROVEEDORCCPRODUCTOSHISTORIAL] cph2 WITH (NOLOCK)
                                     WHERE cph2.SupplierId=cph.SupplierId AND cph2.ProductoId=cph.ProductoId))", db))
        {
            p.Parameters.Add("@sup", SqlDbType.BigInt).Value = supplierId;
            await using var r = await p.ExecuteReaderAsync();
            while (await r.ReadAsync())
            {
                conceptos.Add(new C.CfdiConcepto
                {
                    ProductoId = (long)r["CPPRODUCTOSID"],
                    Clave      = (string)r["Clave"],
                    Nombre     = (string)r["Nombre"],
                    Unidad     = "PIEZA",
                    Precio     = null,            // aún no lo trae el XML; se obtiene de la matriz
                });
            }
        }

        await C.TodosProductosAsync(db, conceptos);   // precio observado (matriz Moafinet005 → Moafinet012)

        // 2) Resolver la clave de proveedor (si el XML aún no decodificó, precio null) → completar desde la matriz.
        var csb = _csAccessor.GetConexionSigma();
        // The supplier key map is read through the second connection string, and both connections
        // are then handed to the price resolution step.
        var porOrigen = await CompartidoController.ClavesProvAsync(csb);
        await C.ResolverPreciosElegirAsync(csb, db, conceptos, porOrigen, lineaNat: false);   // CFDIs son línea natural → SkuOriginal=SKU

        // 3) Sólo los que traen precio observado → empaquetar como sugerencias.
        int insertados = 0, omitidos = 0;
        var items = new List<object>();
        foreach (var c in conceptos)
        {
            // Concepts that still have no positive price after resolution are counted as omitted
            // and produce no history row.
            if (!c.Precio.HasValue || c.Precio.Value <= 0) { omitidos++; continue; }
            var precio = c.Precio.Value;
            var vig = c.VigenciaPrecio;

            // INSERT en histórico para que el flujo estándar lo pueda usar luego
            await using (var ins = new SqlCommand(@"
INSERT INTO [COMERCIAL].[CCPROVEEDORCCPRODUCTOSHISTORIAL]
  (ProductoId, SupplierId, Clave_Moafinet012, Nombre028, Precio, Vigencia, Unidad, Origen)
VALUES (@p,@s,@k,@c,@pr,@v,'PIEZA','Xml')", db))
            {
                ins.Parameters.Add("@p",  SqlDbType.BigInt).Value   = c.ProductoId;
                ins.Parameters.Add("@s",  SqlDbType.BigInt).Value   = supplierId;
                ins.Parameters.Add("@k",  SqlDbType.NVarChar, 18).Value  = c.Clave ?? "";
                ins.Parameters.Add("@c",  SqlDbType.NVarChar, 240).Value = c.Nombre ?? "";
                ins.Parameters.Add("@pr", SqlDbType.Decimal).Value  = precio;
                // The vigencia is stored as a date when ParseVigencia can read it, and as NULL
                // otherwise.
                ins.Parameters.Add("@v",  SqlDbType.Date).Value     = ParseVigencia(vig) is DateTime vDt ? vDt : DBNull.Value;
                // A failed insert counts as omitted and skips the item, so every item returned had
                // its history row written.
                try { await ins.ExecuteNonQueryAsync(); insertados++; } catch { omitidos++; continue; /* duplicado = la matriz ya lo tiene para este supplierId */ }
            }

            items.Add(new
            {
                productoId    = c.ProductoId,
                clave         = c.Clave,
                nombre        = c.Nombre,
                unidad        = c.Unidad,
                precio        = precio,
                vigencia      = vig,
                folio         = c.Folio,
                rfcEmisor     = c.RfcEmisor,
                rfcReceptor   = c.RfcReceptor,
                fecha         = c.Fecha,
                uuid          = c.Uuid,
                origen        = "xml-sugerencia"   // marca visual: precio aprendido del CFDI, no capturado a mano
            });
        }

        // propuestas always equals insertados by construction. omitidos counts both unpriced
        // concepts and failed inserts.
        return Ok(new
        {
            ok = true,
            propuestas = items.Count,
            insertados,
            omitidos,
            items
        });
    }

    // ============================================================
    //  LISTA DE PRECIOS DE UN PROVEEDOR — Modal "Lista de precios del proveedor"
    //  Pantalla maestra (estilo SIGMA Consulta_Lista): LEFT JOIN catálogo × precio del proveedor.
    //  Si el SKU trae código de proveedor → "VinculadoASku" (verde); si NO → "Sugerido" (amarillo).
    // ============================================================
    [HttpGet("lista-precios-proveedor")]
    public async Task<IActionResult> ListaPreciosProveedor(long proveedorId, string? q = null)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs))
            return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        if (proveedorId <= 0)
            return BadRequest(new { ok = false, mensaje = "Falta proveedorId." });

        try
        {
            using var db = new SqlConnection(cs); await db.OpenAsync();
            // A blank q is sent as NULL rather than as an empty string, so the procedure receives
            // no filter.
            using var dt = await C.EjecutarTablaAsync(db, "sp_Compras_ListaPreciosProveedor_v1",
                new SqlParameter("@ProveedorId", SqlDbType.BigInt) { Value = proveedorId },
                new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = string.IsNullOrWhiteSpace(q) ? DBNull.Value : q });
            // Numeric and date columns are read through the same accessor as the text columns,
            // unlike the export, which formats them explicitly.
            var items = dt.AsEnumerable().Select(r => new
            {
                productoId   = C.S(r, "ProductoId"),
                clave        = C.S(r, "Clave"),
                nombre       = C.S(r, "Nombre"),
                unidad       = C.S(r, "Unidad"),
                claveSat     = C.S(r, "ClaveSat"),
                unidadSat    = C.S(r, "UnidadSat"),
                tasaIva      = C.S(r, "TasaIva"),
                claveProv    = C.S(r, "ClaveProv"),
                nombreProv   = C.S(r, "NombreProv"),
                precio       = C.S(r, "Precio"),
                precioPrev   = C.S(r, "PrecioPrev"),
                vigencia     = C.S(r, "Vigencia"),
                unidadProv   = C.S(r, "UnidadProv"),
                minimo       = C.S(r, "Minimo"),
                moneda       = C.S(r, "Moneda"),
                origen       = C.S(r, "Origen"),
                estado       = C.S(r, "Estado")
            });
            // total is the number of rows the procedure returned, the same as the number of items.
            return Ok(new { ok = true, items, total = dt.Rows.Count });
        }
        catch (Exception ex) { _logger.LogError(ex, "ListaPreciosProveedor SP falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }
    }

    // ============================================================
    //  ELIMINAR PRECIO DE PROVEEDOR — corrección puntual (delete fila en CCProveedoresProducto).
    //  El histórico queda intacto (es bitácora inmutable). Próxima cotización re-cruza al catálogo.
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.PreciosProveedor")]
    [HttpPost("eliminar-precio-proveedor")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EliminarPrecioProveedor([FromBody] JsonElement body)
    {
        long supplierId = body.TryGetProperty("supplierId", out var s) && s.ValueKind == JsonValueKind.Number ? s.GetInt64() : 0;
        long productoId = body.TryGetProperty("productoId", out var d) && d.ValueKind == JsonValueKind.Number ? d.GetInt64() : 0;
        if (supplierId <= 0 || productoId <= 0) return BadRequest(new { ok = false, mensaje = "Faltan supplierId o productoId." });

        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        // Only [COMERCIAL].[CCPROVEEDORCCPRODUCTOS] is touched; no history table is involved.
        await using var del = new SqlCommand(@"DELETE FROM [COMERCIAL].[CCPROVEEDORCCPRODUCTOS] WHERE SupplierId=@s AND ProductoId=@p", db);
        del.Parameters.Add("@s", SqlDbType.BigInt).Value = supplierId;
        del.Parameters.Add("@p", SqlDbType.BigInt).Value = productoId;
        int rows = await del.ExecuteNonQueryAsync();
        // Zero rows affected still returns ok=true, so the client must read rowsAffected to tell a
        // real delete from a no-op.
        return Ok(new { ok = true, rowsAffected = rows });
    }

    // ============================================================
    //  EXPORTAR PRECIOS DE PROVEEDOR — Devuelve todos los SKU como JSON para que el navegador construya el xlsx (ExcelJS).
    //  Para mantener el pipeline del módulo (sin ClosedXML) y aprovechar exceljs ya traído en cliente.
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.PreciosProveedor")]
    [HttpGet("exportar-precios-proveedor")]
    public async Task<IActionResult> ExportarPreciosProveedor(long proveedorId)
    {
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });
        if (proveedorId <= 0) return BadRequest(new { ok = false, mensaje = "Falta proveedorId." });

        // Reusa el SP dedicado de la lista completa (sin filtro). Evitar drift entre exportar/listar con SQL inline duplicado.
        var dt = await ListaPreciosProveedorInterno(cs, proveedorId, null);
        // Decimals are formatted with "0.####", which keeps up to four decimals and drops trailing
        // zeros, so 12.5000 becomes "12.5" and 3 becomes "3". NULLs become empty strings and
        // Vigencia is written as yyyy-MM-dd, so the client receives plain text cells. The decimal
        // separator follows the server's current culture.
        var filas = dt.AsEnumerable().Select(r => new
        {
            claveProducto    = C.S(r, "Clave"),
            productoNombre   = C.S(r, "Nombre"),
            claveSat         = C.S(r, "ClaveSat"),
            unidadSat        = C.S(r, "UnidadSat"),
            tasaIva          = r["TasaIva"] == DBNull.Value ? "" : Convert.ToDecimal(r["TasaIva"]).ToString("0.####"),
            claveProveedor   = C.S(r, "ClaveProv"),
            nombreProveedor  = C.S(r, "NombreProv"),
            precio           = r["Precio"] == DBNull.Value ? "" : Convert.ToDecimal(r["Precio"]).ToString("0.####"),
            precioAnterior   = r["PrecioPrev"] == DBNull.Value ? "" : Convert.ToDecimal(r["PrecioPrev"]).ToString("0.####"),
            vigencia         = r["Vigencia"] == DBNull.Value ? "" : Convert.ToDateTime(r["Vigencia"]).ToString("yyyy-MM-dd"),
            unidad           = C.S(r, "UnidadProv"),
            minimo           = r["Minimo"] == DBNull.Value ? "" : Convert.ToDecimal(r["Minimo"]).ToString("0.####"),
            moneda           = C.S(r, "Moneda"),
            incluyeIVA       = C.S(r, "IncluyeIVA"),
            origen           = C.S(r, "Origen")
        }).ToList();
        return Ok(new { ok = true, items = filas });
    }

    // ============================================================
    //  IMPORTAR PRECIOS DE PROVEEDOR — Receive CSV/XLSX precargado del navegador (exceljs ya parseó).
    //  El cliente envía la matriz como array de objetos {claveProducto, clavePropProveedor, precio, vigencia, ...}.
    //  Dos fases: modo=preview → vincula en silencio, reporta stats y conflictos. modo=commit → inserta en histórico + actualiza CCPROVEEDORCCPRODUCTOS.
    // ============================================================
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.PreciosProveedor")]
    [HttpPost("importar-precios-proveedor")]
    [ValidateAntiForgeryToken]
    [RequestSizeLimit(10_000_000)]
    public async Task<IActionResult> ImportarPreciosProveedor(
        [FromForm] long proveedorId,
        [FromForm] IFormFile file,
        [FromForm] string modo = "preview")
    {
        // An empty or missing file fails first, before the supplier id or the connection is
        // checked.
        if (file == null || file.Length == 0) return BadRequest(new { ok = false, mensaje = "El archivo está vacío." });
        if (proveedorId <= 0) return BadRequest(new { ok = false, mensaje = "Falta proveedorId." });
        // modo is trimmed and lower-cased, and any value is passed on; ImportarPreciosInterno
        // decides what preview and commit mean.
        modo = (modo ?? "preview").Trim().ToLowerInvariant();

        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrEmpty(cs)) return StatusCode(503, new { ok = false, mensaje = "BD no disponible." });

        var ext = (Path.GetExtension(file.FileName) ?? "").ToLowerInvariant();
        // The extension comes from the client's file name and is compared in lower case, so
        // "LISTA.XLSX" passes. The file's bytes are never read here.
        if (ext is not ".csv" and not ".xlsx")
            return BadRequest(new { ok = false, mensaje = "Solo se aceptan archivos .csv o .xlsx." });

        // El cliente manda `lineas` como JSON ya parseado con exceljs (el mismo motor que ya está en este portal)
        // + `opts` con el mapping detectado. Aquí sólo confirmamos shape.
        var lineasFromCliente = Request.Form.TryGetValue("lineas", out var jsLineas) ? jsLineas.ToString() : "";
        if (string.IsNullOrWhiteSpace(lineasFromCliente))
            return BadRequest(new { ok = false, mensaje = "Falta el campo `lineas` (parseado en cliente con exceljs)." });

        // opts defaults to an empty JSON object when the field is absent.
        var optsJson = Request.Form.TryGetValue("opts", out var jsOpts) ? jsOpts.ToString() : "{}";
        return await ImportarPreciosInterno(cs, proveedorId, lineasFromCliente, optsJson, modo);
    }

    /// <summary>Parsea fecha en formatos típicos: DD/MM/YYYY (MX), DD-MM-YYYY, YYYY-MM-DD (ISO), MM/DD/YYYY (US).
    /// Si ninguno aplica, interpreta con la cultura es-MX. Un DateTime se toma tal cual (solo la fecha).</summary>
    private static DateTime? ParseVigencia(object? o)
    {
        if (o == null) return null;
        // A DateTime keeps its day and loses its time of day; any other object is read through
        // ToString.
        if (o is DateTime dt) return dt.Date;
        var s = (o.ToString() ?? "").Trim();
        if (s.Length == 0) return null;
        // The exact formats are tried in order, day-first before month-first. Text that fits both,
        // such as 03/04/yyyy, is therefore read as day 3 of month 4.
        var formatos = new[] { "dd/MM/yyyy", "dd-MM-yyyy", "yyyy-MM-dd", "MM/dd/yyyy" };
        if (DateTime.TryParseExact(s, formatos, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var d))
            return d.Date;
        // The es-MX fallback accepts other layouts, for example a month name or an added time; any
        // time part is then dropped by .Date.
        if (DateTime.TryParse(s, System.Globalization.CultureInfo.GetCultureInfo("es-MX"),
            System.Globalization.DateTimeStyles.None, out var e))
            return e.Date;
        // Anything still unparsed yields null, which the callers store as NULL.
        return null;
    }

    // ============================================================
    //  SUGERIR productos del catálogo para el draft del Modal 1 (auto-poblar).
    //  Recibe: { descripcion, claveProdServ (opcional) }. Devuelve top N candidatos con
    //  similitud del catálogo + sugerencia AI ("¿cuál se parece más a esta descripción?")
    //  Reusa las mismas fuentes que matching-xml (heurística por nombre + clave SAT) pero acota a la descripción del BORRADOR.
    // ============================================================
    /// <summary>
    /// Rate-limited by the HeavyOpPolicy limiter. The AI, configuration and embedding services are
    /// injected per call, not through the constructor.
    /// </summary>
    [HttpPost("sugerir-productos")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> SugerirProductos(
        [FromBody] JsonElement body,
        [FromServices] EnlaceComercialPro.Services.IAIService aiService,
        [FromServices] Microsoft.Extensions.Configuration.IConfiguration config,
        [FromServices] EnlaceComercialPro.Services.EmbeddingService emb)
    {
        var descripcion = body.TryGetProperty("descripcion", out var d) && d.ValueKind == JsonValueKind.String ? (d.GetString() ?? "") : "";
        var claveProdServ = body.TryGetProperty("claveProdServ", out var cps) && cps.ValueKind == JsonValueKind.String ? (cps.GetString() ?? "") : "";
        // Prioridad al proveedor SELECCIONADO del draft (opcional): el catálogo carga con "tope = su lista de precios" y el top-K puede
        // cruzar 25 candidatos por claveProdServ. Sin supplierId el modal pasa el default del bridge (25).
        long supplierId = body.TryGetProperty("supplierId", out var sid) && (sid.ValueKind == JsonValueKind.Number) ? sid.GetInt64() : 0;

        // The connection is checked before the description, so a missing database gives 503 even
        // when the description is empty. A blank description then returns ok with no candidates
        // and no call to the suggester.
        var cs = _csAccessor.GetConexionIBC();
        if (string.IsNullOrWhiteSpace(cs))
            return StatusCode(503, new { ok = false, error = "Conexión BD no disponible.", hint = "Revisa AppSettings.ConnectionStrings." });
        if (string.IsNullOrWhiteSpace(descripcion))
            return Ok(new { ok = true, candidatos = Array.Empty<object>(), mensaje = "Sin descripción, sin sugerencia." });

        // 1) Llamar al sugeridor unificado (host) ⇒ candidatos + sugerencia IA (embeddings + SQL nativo). productoId 0.
        var (cands, iaCalled, iaError) = await EnlaceComercialPro.Services.Productos.SugerenciasProductos.SugerirAsync(
            aiService, emb, config, cs, descripcion, claveProdServ, producto: null, productoId: 0, topCandidatos: 25,
            lineaNatural: true,   // LÍNEA NATURAL: SKU primario + código SAT + Proveedor "auto_xml" si tiene código propio; sin precios variantes.
            supplierId: supplierId);
        // iaCalled and iaError are reported as they come back. bridgeError is "sin-match" only
        // when the candidate list is empty, and null otherwise.
        return Ok(new
        {
            ok = true,
            candidatos = cands,
            sugerenciaIA = new { solicitada = iaCalled, error = iaError },
            bridgeError = cands.Count == 0 ? "sin-match" : null,
        });
    }

    /// <summary>
    /// Reads the connection string on every access; nothing is cached.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();

    // ------------------------------------------------------------------
    //  Dashboard analítico de pagos a proveedores (CxP) — portado de la
    //  versión vieja con 3 mejoras honestas:
    //   (1) leer MOAFINET007 read-only en @@servername_SIGMA (el 2022 ya no existe local);
    //   (2) el facVenc se calcula en C# desde las formas de pago del PROVEEDOR (Com026.EdC protegygrado1..3 = Mov1/2/3dias),
    //       NO de DateTime.Today como hacía el original;
    //   (3) la deuda VIVA = facI - facAb - facND + facNC (+ facAd) de MOAFINET007 (una prestada amortizada).
    //  El corte define TODO (deuda viva, vencimiento, aging). Solo se incluyen
    //  facturas prestadas/unidades/importadas con EmpresaId='E02'.
    // ------------------------------------------------------------------

    private static string TramoDe(int diasVencido)
    {
        // Thresholds in days: 0 or less is current, then 1 to 365, 366 to 1096, 1097 to 3657, and
        // above. Example: 400 days gives "Vencido hasta 3 años" and 3657 gives "Vencido hasta 10
        // años".
        if (diasVencido <= 0) return "Aún vigente";
        if (diasVencido <= 365) return "Vencido hasta 1 año";
        if (diasVencido <= 365 * 3 + 1) return "Vencido hasta 3 años";
        if (diasVencido <= 365 * 10 + 7) return "Vencido hasta 10 años";
        return "Vencido a más de 10 años...";
    }

    /// <summary>Lee MOAFINET007 (factura de proveedor) desde la BD de SIGMA (read-only).
    /// Una fila por empresa proyectada; el set completo de orígenes vive en BriteVex.sp_CxP_ReceptoresPagoFacturas_v1,
    /// la fuente oficial de esta proyección. Mantengo la ventana de fechas del proyecto.</summary>
    private async Task<List<CxpFila>> CargarCxpAsync(SqlConnection db, DateTime corte)
    {
        // Asks for the widest possible date window so that the procedure's date filter drops
        // nothing, and adds every returned row as is.
        var lista = new List<CxpFila>();
        // Las filas amortizadas (deuda viva < total con total > 0) salen del espacio de
        // resolución; esta carga se centraliza en Modulos.CxP.Services.FacturasOlvidadasService (reusa el SP).
        lista.AddRange(await EnlaceComercialPro.Modulos.CxP.Services.FacturasOlvidadasService.ListarFacturasSpAsync(
            db,
            new DateTime(1753, 1, 1, 0, 0, 0, DateTimeKind.Utc),
            new DateTime(9999, 12, 31, 23, 59, 59, 999, DateTimeKind.Utc)));
        return lista;
    }

    /// <summary>Parsea corte viniendo como "yyyy-MM-dd". Si vacío o inválido, devuelve hoy (UTC date).</summary>
    private static DateTime ParseCorte(string? corte)
    {
        // Only the exact yyyy-MM-dd form is accepted. A null, blank or differently shaped value,
        // such as one with a single-digit month, falls back to today's UTC date.
        if (!DateTime.TryParseExact(corte ?? "",
            "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var c))
            return DateTime.UtcNow.Date;
        return c.Date;
    }

    // ----------------- alertas de vencimiento (CxP, servidor → landing del jefe de finanzas) -----------------
    // Dispara el aviso por correo cuando la semana ENTRANTE (lun–dom) arranca dentro de ≤7 días y aún
    // tiene facturas sin vencer; si entre ambas hay más de ~7 días de diferencia proyectada, va un aviso
    // extra de urgencia. Idempotente por KV CtrlPagos::AvisoVenc / CtrlPagosVenc (sin jobs en sin-pm2).
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasFlujo.CxP", "ComprasFlujo.Admin")]
    [HttpGet("cxp/alertas")]
    public async Task<IActionResult> CxpAlertas()
    {
        // Any exception is caught and its message returned. The response is always ok=true, with
        // avisado false when the evaluation fails.
        var avisado = false; var mensaje = "";
        try { avisado = await EnlaceComercialPro.Services.CfdiCompraVencPagoService.EvaluarAlertaAsync(); }
        catch (Exception ex) { mensaje = ex.Message; }
        return Ok(new { ok = true, avisado, mensaje });
    }

    /// <summary>Valida el UUID y arma el nombre de archivo del XML (uuid en minúsculas + extensión).</summary>
    private static bool TryUuidArchivo(string uuid, out string fileName)
    {
        // Guid.TryParse accepts several layouts (hyphenated, in braces, or 32 plain digits), and
        // all of them are normalized to the lower-case hyphenated form, so one invoice always maps
        // to one file name.
        fileName = "";
        if (!Guid.TryParse((uuid ?? "").Trim(), out var g))
            return false;
        fileName = g.ToString("D").ToLowerInvariant() + ".xml";
        return true;
    }

    // =====================================================================
    //  DESCARGA DEL XML ORIGINAL ( acuse en cifrado )
    //  GET /api/compras-flujo/descargar-xml/{uuid}
    //  El acuse se cifra; si no se puede cifrar (la carpeta no está mapeada / no hay acceso),
    //  se sirve el XML original tal cual con aviso.
    // =====================================================================
    [HttpGet("descargar-xml/{uuid}")]
    public async Task<IActionResult> DescargarXmlCompra(string uuid)
    {
        // The storage key is built only from the normalized GUID, so it holds just hex digits,
        // hyphens and ".xml".
        if (!TryUuidArchivo(uuid, out var baseName))
            return BadRequest(new { ok = false, mensaje = "UUID inválido." });

        var xml = CompartidoController.ProveedorAssets.Get($"XmlProveedor/{baseName}");
        if (string.IsNullOrEmpty(xml))
            return NotFound(new { ok = false, mensaje = $"No se encontró el comprobante en almacén (generado el {ProveedorBridgeCfg.GenPorRefer()}). Reintenta en un momento." });

        // A null from EncryptFile means encryption was not possible. Otherwise the encrypted bytes
        // go out with the helper's content type and file name.
        var enc = EnlaceComercialPro.Services.CifradoHelper.EncryptFile(xml);
        if (enc is null)
        {
            // No se pudo cifrar (p.ej. el bridge / la carpeta no es accesible): se sirve el XML tal cual con aviso explícito.
            Response.Headers["X-Aviso-Desarrollo-Contabilidad"] = EnlaceComercialPro.Services.CifradoHelper.Aviso();
            // The plain XML is sent as UTF-8 under the lower-case uuid file name.
            return File(System.Text.Encoding.UTF8.GetBytes(xml), "application/xml", baseName);
        }
        return File(enc, EnlaceComercialPro.Services.CifradoHelper.ContentType, EnlaceComercialPro.Services.CifradoHelper.CfdiEncName(baseName));
    }

    // =====================================================================
    //  PERSISTENCIA DEL XML — cuando el bridge aplicó el CFDI, guarda el XML
    //  en la carpeta de recibidos para que "Ver" muestre la factura con el formato real.
    // =====================================================================
    private async Task<string?> PersistirXmlSiPresente(JsonElement body, IActionResult result, bool esPago)
    {
        try
        {
            // OkObjectResult is itself an ObjectResult, so any object result counts here,
            // including error statuses forwarded from the bridge; the check on "cfdi" below makes
            // the decision.
            var ok = result as OkObjectResult ?? (result as ObjectResult);
            JsonElement? json = null;
            if (ok?.Value != null)
            {
                // Serializing the result value back into a JsonElement lets Ok payloads and error
                // payloads be inspected the same way.
                var serialized = System.Text.Json.JsonSerializer.SerializeToElement(ok.Value);
                json = serialized;
            }
            var xml = body.TryGetProperty("xml", out var px) && px.ValueKind == JsonValueKind.String ? px.GetString() : null;
            if (string.IsNullOrWhiteSpace(xml)) return null;

            // Storage happens only when the bridge reply has a cfdi property; otherwise nothing is
            // written and the method returns null.
            if (json == null || !json.Value.TryGetProperty("cfdi", out _)) return null;

            var cs = _csAccessor.GetConexionIBC();
            if (string.IsNullOrEmpty(cs)) return null;
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            // The UUID is taken from the submitted XML and returned once the write succeeds; null
            // always means nothing was stored.
            var uuid = C.UuidDe(xml);
            await GuardarXmlEnCarpetaLorlerel(db, xml, uuid);
            return uuid;
        }
        catch (Exception ex) { _logger.LogWarning(ex, "PersistirXmlSiPresente falló"); return null; }
    }

    /// <summary>OLE: ruta con parámetro <c>OpToken</c> (selector de operación en el bridge). Sin
    /// token válido la ruta pasa tal cual.</summary>
    internal static string? OpTokenDe(JsonElement body)
    {
        // Returns a token only when the body is an object with a string OpToken that matches
        // _opTokenRx after trimming; every other case yields null.
        if (body.ValueKind != JsonValueKind.Object || !body.TryGetProperty("OpToken", out var el) || el.ValueKind != JsonValueKind.String) return null;
        var t = (el.GetString() ?? "").Trim();
        return _opTokenRx.IsMatch(t) ? t : null;
    }

    internal static string RutaConOp(string ruta, string token)
    {
        if (string.IsNullOrWhiteSpace(token) || !_opTokenRx.IsMatch(token)) return ruta;
        // Example: "/api/a" becomes "/api/a?OpToken=<token>" and "/api/a?x=1" becomes
        // "/api/a?x=1&OpToken=<token>", with the token URL-escaped. A blank or non-matching token
        // leaves the route unchanged.
        return ruta.Contains('?') ? $"{ruta}&OpToken={Uri.EscapeDataString(token)}" : $"{ruta}?OpToken={Uri.EscapeDataString(token)}";
    }
}
