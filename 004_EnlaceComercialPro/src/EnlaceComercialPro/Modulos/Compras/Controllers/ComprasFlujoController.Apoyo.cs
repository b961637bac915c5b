/*
 * Members of ComprasFlujoController that its pieces call and that stand in no piece, written from
 * their callers: the supplier price list read for the export, the price import behind
 * importar-precios-proveedor, and the copy of a CFDI's XML into the received-CFDI folder.
 */
using System.Data;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>Lista completa de precios del proveedor (mismo SP que la pantalla).</summary>
    private static async Task<DataTable> ListaPreciosProveedorInterno(string cs, long proveedorId, string? q)
    {
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        return await C.EjecutarTablaAsync(db, "sp_Compras_ListaPreciosProveedor_v1",
            new SqlParameter("@ProveedorId", SqlDbType.BigInt) { Value = proveedorId },
            new SqlParameter("@Q", SqlDbType.NVarChar, 240) { Value = string.IsNullOrWhiteSpace(q) ? DBNull.Value : q });
    }

    /// <summary>preview: cruza cada línea con el catálogo por clave y reporta vinculadas, sin cruzar y
    /// conflictos (precio inválido); commit: además guarda precio vigente + histórico de las vinculadas.</summary>
    private async Task<IActionResult> ImportarPreciosInterno(string cs, long proveedorId, string lineasJson, string optsJson, string modo)
    {
        JsonElement lineas;
        try { lineas = JsonSerializer.Deserialize<JsonElement>(lineasJson); }
        catch (JsonException) { return BadRequest(new { ok = false, mensaje = "`lineas` no es JSON válido." }); }
        if (lineas.ValueKind != JsonValueKind.Array)
            return BadRequest(new { ok = false, mensaje = "`lineas` debe ser un arreglo." });
        if (modo != "preview" && modo != "commit")
            return BadRequest(new { ok = false, mensaje = "modo debe ser preview o commit." });

        try
        {
            using var db = new SqlConnection(cs);
            await db.OpenAsync();
            int vinculadas = 0, sinCruce = 0, guardadas = 0;
            var conflictos = new List<object>();
            var fila = 0;
            foreach (var l in lineas.EnumerateArray())
            {
                fila++;
                var clave = TextoDe(l, "claveProducto").Trim();
                var precio = NumeroDe(l, "precio");
                if (clave.Length == 0) { sinCruce++; continue; }
                long productoId;
                await using (var p = new SqlCommand("SELECT TOP 1 CPPRODUCTOSID FROM dbo.CPPRODUCTOS WITH (NOLOCK) WHERE Clave_Moafinet012 = @k", db))
                {
                    p.Parameters.Add("@k", SqlDbType.NVarChar, 18).Value = clave;
                    productoId = Convert.ToInt64(await p.ExecuteScalarAsync() ?? 0L);
                }
                if (productoId <= 0) { sinCruce++; continue; }
                if (precio is not > 0m) { conflictos.Add(new { fila, clave, motivo = "precio inválido" }); continue; }
                vinculadas++;
                if (modo != "commit") continue;
                var unidad = TextoDe(l, "unidad");
                await UpsertMetaYHistAsync(db, proveedorId, productoId, (double)precio.Value, null,
                    TextoDe(l, "vigencia"), unidad.Length == 0 ? "PIEZA" : unidad, (double?)NumeroDe(l, "minimo"),
                    TextoDe(l, "moneda"), "Importacion");
                guardadas++;
            }
            return Ok(new { ok = true, modo, total = fila, vinculadas, sinCruce, guardadas, conflictos });
        }
        catch (Exception ex) { _logger.LogError(ex, "ImportarPreciosProveedor falló"); return StatusCode(500, new { ok = false, mensaje = ex.Message }); }

        static string TextoDe(JsonElement e, string p) =>
            e.ValueKind == JsonValueKind.Object && e.TryGetProperty(p, out var v) && v.ValueKind != JsonValueKind.Null
                ? (v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : v.GetRawText()) : "";
        static decimal? NumeroDe(JsonElement e, string p)
        {
            if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(p, out var v)) return null;
            if (v.ValueKind == JsonValueKind.Number && v.TryGetDecimal(out var d)) return d;
            return v.ValueKind == JsonValueKind.String && decimal.TryParse(v.GetString(), System.Globalization.NumberStyles.Number,
                System.Globalization.CultureInfo.InvariantCulture, out var s) ? s : null;
        }
    }

    /// <summary>Copia el XML a la carpeta de CFDI recibidos configurada (uuid en minúsculas + .xml).</summary>
    private static async Task GuardarXmlEnCarpetaLorlerel(SqlConnection db, string xml, string uuid)
    {
        if (!TryUuidArchivo(uuid, out var archivo)) return;
        var carpeta = (await ComprasXmlArchivoDatos.RutaCfdiLorlerelAsync(db) ?? "").Trim();
        if (carpeta.Length == 0) return;
        Directory.CreateDirectory(carpeta);
        await System.IO.File.WriteAllTextAsync(Path.Combine(carpeta, archivo), xml, System.Text.Encoding.UTF8);
    }

    // Contextos de configuración (clave/valor) que leen ConfigValor y ConfigTexto.
    private struct ContextoConfigValor { public List<Modelos.ConfigClaveValor> cfg; }
    private struct ContextoConfigTexto { public List<Modelos.ConfigClaveValor> cfg; }

    // Marcas de rastro técnico que MensajeNegocioSeguro no deja llegar al cliente.
    private static readonly string[] _rastrosTecnicos =
    {
        "sql", "select ", "insert ", "update ", "delete ", "constraint", "exception", "stack", " at ",
        "timeout", "deadlock", "foreign key", "primary key", "invalid object", "syntax", "null reference", "object reference",
    };

    private SqlConnection _dbComercial => new(_connectionString);

    /// <summary>Cadena de la instancia del ERP y su catálogo por defecto.</summary>
    private (string ConnectionString, string BaseDatos) AddConnInfo() => ComprasDatos.CadenaInstancia(_connectionString);

    private static async Task<string> AddEmpresaRfc(SqlConnection db) =>
        ((await ComprasAddDatos.RfcEmpresaAsync(db)) ?? "").Trim().ToUpperInvariant();

    private string ReqPath() => Request.Path.Value ?? "";

    /// <summary>Primer campo presente (número o texto numérico) como long; 0 si ninguno.</summary>
    private static long JsonLong(JsonElement e, params string[] claves)
    {
        foreach (var k in claves)
        {
            if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(k, out var v)) continue;
            if (v.ValueKind == JsonValueKind.Number && v.TryGetInt64(out var n)) return n;
            if (v.ValueKind == JsonValueKind.String && long.TryParse(v.GetString(), out var s)) return s;
        }
        return 0L;
    }

    private static decimal? JsonDec(JsonElement e, params string[] claves)
    {
        foreach (var k in claves)
        {
            if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(k, out var v)) continue;
            if (v.ValueKind == JsonValueKind.Number && v.TryGetDecimal(out var n)) return n;
            if (v.ValueKind == JsonValueKind.String && decimal.TryParse(v.GetString(), System.Globalization.NumberStyles.Number,
                    System.Globalization.CultureInfo.InvariantCulture, out var s)) return s;
        }
        return null;
    }

    /// <summary>(ok, error, cuerpo) de un resultado de acción: ok si el estado es 2xx y el cuerpo no dice ok=false.</summary>
    private static (bool Ok, string? Error, JsonElement Datos) InfoResultado(IActionResult r)
    {
        int estado = r is IStatusCodeActionResult sc ? sc.StatusCode ?? 200 : 200;
        var datos = r is ObjectResult o && o.Value != null ? JsonSerializer.SerializeToElement(o.Value) : default;
        bool ok = estado is >= 200 and < 300;
        string? error = null;
        if (datos.ValueKind == JsonValueKind.Object)
        {
            if (datos.TryGetProperty("ok", out var pOk) && pOk.ValueKind == JsonValueKind.False) ok = false;
            foreach (var k in new[] { "mensaje", "error", "message" })
                if (datos.TryGetProperty(k, out var m) && m.ValueKind == JsonValueKind.String) { error = m.GetString(); break; }
        }
        return (ok, ok ? null : error ?? $"HTTP {estado}", datos);
    }

    /// <summary>Registra en la bitácora de compras el resultado de una acción; nunca bloquea la respuesta.</summary>
    private async Task BitacoraDeResultadoAsync(string accion, IActionResult r, long ocId, long docId, decimal? monto, string? detalle = null)
    {
        try
        {
            var cs = _connectionString;
            if (string.IsNullOrWhiteSpace(cs)) return;
            var (ok, error, _) = InfoResultado(r);
            using var db = new SqlConnection(cs);
            await ComprasBitacoraDatos.RegistrarAsync(db, User?.Identity?.Name ?? "", string.IsNullOrEmpty(accion) ? ReqPath() : accion,
                ocId, docId, monto, ok ? "OK" : "ERROR", detalle ?? error, HttpContext?.Connection.RemoteIpAddress?.ToString() ?? "");
        }
        catch (Exception ex) { _logger.LogWarning(ex, "Bitácora de compras falló ({Accion})", accion); }
    }

    /// <summary>OC de origen de un documento (la propia OC si ya lo es); 0 si no se encuentra.</summary>
    private async Task<long> ResolverOcAsync(long docId)
    {
        if (docId <= 0 || string.IsNullOrWhiteSpace(_connectionString)) return 0L;
        try
        {
            using var db = new SqlConnection(_connectionString);
            return await Dapper.SqlMapper.ExecuteScalarAsync<long?>(db, ComprasFlujoSql.OcDeDocumento, new { id = docId }) ?? 0L;
        }
        catch (Exception ex) { _logger.LogWarning(ex, "No se pudo resolver la OC del documento {Id}", docId); return 0L; }
    }

    /// <summary>Liga una factura a la OC en el bridge (POST /api/Integracion/ligar-oc).</summary>
    private Task<IActionResult> LigarFacturaAOCCore(JsonElement body) =>
        ProxyAlBridge("/api/Integracion/ligar-oc", body, "ligar factura a OC");

    private static string[] TokenizeForMatch(string? texto) => EnlaceComercialPro.Services.Productos.ProductoSugeridor.Tokens(texto);

    private static int ScoreMatch(string[] tokens, EnlaceComercialPro.Services.Productos.ProductoCandidato c, string claveProdServ, string? nombre) =>
        EnlaceComercialPro.Services.Productos.ProductoSugeridor.Puntuar(tokens, c, claveProdServ, nombre);

    /// <summary>Empresa de la sesión, a la que pertenece el enlace público de la OC.</summary>
    private static string ResolverActorOc(HttpContext ctx) => TenantBridgeMiddleware.GetEmpresaId(ctx) ?? "";

    /// <summary>Crea el enlace público de la OC y revoca los pendientes anteriores; devuelve el token.</summary>
    private static async Task<string> SellarOcEnlaceAsync(string cs, string empresaId, long ocId, string? folio, string? rfc, string? para, string? usuario)
    {
        var token = await OcEnlacePublico.CrearAsync(cs, empresaId, ocId, folio, rfc, para, usuario ?? "");
        await OcEnlacePublico.RevocarAnterioresAsync(cs, empresaId, ocId, token);
        return token;
    }

    private async Task RegistrarBitacoraAsync(string accion, long ocId, long docId, decimal? monto, bool ok, string? detalle)
    {
        var cs = _connectionString;
        if (string.IsNullOrWhiteSpace(cs)) return;
        using var db = new SqlConnection(cs);
        await ComprasBitacoraDatos.RegistrarAsync(db, User?.Identity?.Name ?? "", accion, ocId, docId, monto, ok ? "OK" : "ERROR", detalle,
            HttpContext?.Connection.RemoteIpAddress?.ToString() ?? "");
    }

    // ── Envíos de precios del proveedor: joined to ComprasPrecioSubmitDatos / ComprasPreciosDatos ──
    private static Task<PrecioSubmitCabecera> ObtenerCabeceraSubmitAsync(SqlConnection cn, long submitId) => ComprasPrecioSubmitDatos.CabeceraAsync(cn, submitId);
    private static Task<dynamic> ObtenerCabeceraSubmitDetalleAsync(SqlConnection cn, long id) => ComprasPrecioSubmitDatos.CabeceraDetalleAsync(cn, id);
    private static Task<List<object>> ListarItemsSubmitAsync(SqlConnection cn, long id, long proveedorErpId) => ComprasPrecioSubmitDatos.RenglonesDetalleAsync(cn, id, proveedorErpId);
    private static Task<bool> TomarSubmitParaAplicarAsync(SqlConnection cn, SqlTransaction tx, long submitId) => ComprasPrecioSubmitDatos.TomarLockAsync(cn, tx, submitId);
    private static Task<List<PrecioSubmitItemAplicar>> ObtenerItemsPorAplicarAsync(SqlConnection cn, SqlTransaction tx, long submitId, long[] ids) => ComprasPrecioSubmitDatos.PendientesAsync(cn, tx, submitId, ids);
    private static Task<int> MarcarItemAplicadoAsync(SqlConnection cn, SqlTransaction tx, long id, long submitId, string usuario) => ComprasPrecioSubmitDatos.ReclamarRenglonAsync(cn, tx, id, submitId, usuario);
    private static Task<bool> MetaPreciosDisponibleAsync(SqlConnection cn, SqlTransaction tx) => ComprasPreciosDatos.TablasMetaHistAsync(cn, tx);
    private static Task<double?> ObtenerCostoActualAsync(SqlConnection cn, long productoId, long proveedorErpId, SqlTransaction tx) => ComprasPreciosDatos.CostoActualAsync(cn, productoId, proveedorErpId, tx);
    private static Task ActualizarCostoProveedorErpAsync(SqlConnection cn, SqlTransaction tx, long proveedorErpId, long productoId, decimal costo, string referencia) =>
        ComprasPreciosDatos.UpsertPrecioProveedorTxAsync(cn, tx, proveedorErpId, productoId, costo, referencia);
    private static Task<int> UpsertMetaYHistTxAsync(SqlConnection cn, SqlTransaction tx, long proveedorErpId, long productoId, decimal costo, double? costoAnterior,
        string? vig, string? unidad, decimal? minimo, string? moneda, string origen, string usuario) =>
        ComprasPreciosDatos.UpsertMetaYHistTxAsync(cn, tx, proveedorErpId, productoId, costo, costoAnterior, ParseVigencia(vig), unidad ?? "", minimo, moneda ?? "", origen, usuario);

    /// <summary>Proveedor del ERP (Id_CteProv) de la entidad que envió los precios (Id_Cte); 0 si no hay.</summary>
    private static async Task<long> ResolverProveedorErpIdAsync(SqlConnection cn, long supplierEntityId) =>
        await Dapper.SqlMapper.QueryFirstOrDefaultAsync<long?>(cn, "SELECT TOP (1) Id_CteProv FROM dbo.Clientes_Proveedores WHERE Id_Cte = @id", new { id = supplierEntityId }) ?? 0L;

    /// <summary>Vuelve a fijar el estado del envío según sus líneas (ver EstadoSubmit).</summary>
    private static async Task RecalcEstadoSubmitAsync(SqlConnection cn, long submitId, string usuario, SqlTransaction tx)
    {
        var (ok, rech, err) = await ComprasPrecioSubmitDatos.ContarPorEstadoAsync(cn, submitId, tx);
        var pendientes = (await ComprasPrecioSubmitDatos.PendientesAsync(cn, tx, submitId, Array.Empty<long>())).Count;
        var estado = EstadoSubmit(ok, rech, err, pendientes);
        if (estado != null) await ComprasPrecioSubmitDatos.ActualizarEstadoAsync(cn, submitId, estado, usuario, tx);
    }

    /// <summary>PROCESADO: todas aplicadas; PARCIAL: alguna aplicada y otras rechazadas, con error o pendientes;
    /// RECHAZADO: ninguna aplicada y ninguna pendiente; null (sin cambio): nada resuelto aún o sólo pendientes sin aplicar.</summary>
    internal static string? EstadoSubmit(int ok, int rechazadas, int conError, int pendientes)
    {
        if (ok > 0) return rechazadas == 0 && conError == 0 && pendientes == 0 ? "PROCESADO" : "PARCIAL";
        if (pendientes > 0 || rechazadas + conError == 0) return null;
        return "RECHAZADO";
    }

    // ── Compra mostrador (REQ) ──
    private readonly Dictionary<string, string> _contabDbCache = new(StringComparer.OrdinalIgnoreCase);

    private static async Task<bool> TablaReqAsync(SqlConnection db)
    {
        if (db.State != ConnectionState.Open) await db.OpenAsync();
        return await SynoBex.Modulos.Compras.ComprasReqDatos.ExisteTablaReqAsync(db);
    }

    private IActionResult SinTablaReq() =>
        StatusCode(503, new { ok = false, mensaje = "La tabla de requisiciones (REQ) no existe en esta base." });

    // ── CFDI del proveedor de una OC: joined to ComprasAddDatos ──
    private static Task<bool> ExisteOcAsync(SqlConnection cn, long ocId) => ComprasAddDatos.EsOcVivaAsync(cn, ocId);

    /// <summary>Proveedor (RFC), UUID de referencia y referencia de la OC; null si no existe.</summary>
    private static Task<dynamic?> LeerOcAsync(SqlConnection cn, long ocId) =>
        Dapper.SqlMapper.QueryFirstOrDefaultAsync<dynamic?>(cn, ComprasFlujoSql.OcProveedorReferencia, new { id = ocId });

    /// <summary>Alias de la base de CFDI (contabilidad) cuya empresa tiene el RFC dado; "" si ninguna.</summary>
    private static async Task<string> ResolverBdCfdiAsync(SqlConnection cnErp, string rfcEmpresa)
    {
        var rfc = (rfcEmpresa ?? "").Trim();
        if (rfc.Length == 0) return "";
        foreach (var alias in await ComprasAddDatos.AliasContabilidadAsync(cnErp))
            if (string.Equals((await ComprasAddDatos.RfcContabilidadAsync(cnErp, alias) ?? "").Trim(), rfc, StringComparison.OrdinalIgnoreCase))
                return alias;
        return "";
    }

    private static Task<IEnumerable<dynamic>> ListarCfdisProveedorAsync(SqlConnection cnErp, string dbCfdi, string dbErp, string proveedorRfc, string rfcEmpresa) =>
        ComprasAddDatos.CfdisSinLigarDelProveedorAsync(cnErp, dbCfdi, dbErp, proveedorRfc.Trim().ToUpperInvariant(), rfcEmpresa);

    private static async Task<List<dynamic>> BuscarItemsAsync(SqlConnection cn, string? q) =>
        (await Dapper.SqlMapper.QueryAsync(cn, ComprasFlujoSql.BuscarFlujo, new { q = (q ?? "").Trim() })).ToList();

    // ── Requisición (detalle): joined to ComprasRequisicionesDatos / RequisicionReglas ──
    private static Task<RecReqRow?> ObtenerRequisicionAsync(SqlConnection cn, int id) => ComprasRequisicionesDatos.ObtenerAsync(cn, id);
    private static Task<List<RecReqLinRow>> ObtenerLineasAsync(SqlConnection cn, int id) => ComprasRequisicionesDatos.LineasDetalleAsync(cn, id);
    private static bool PorGenerar(RecReqLinRow l) => Servicios.Recetario.RequisicionReglas.PorGenerar(l);
    private static bool Convertible(RecReqLinRow l) => Servicios.Recetario.RequisicionReglas.Convertible(l);
    private static string? MotivoBloqueoLineas(IEnumerable<RecReqLinRow> lineas) => Servicios.Recetario.RequisicionReglas.MotivoSinComprables(lineas);
    private bool EsMandoCompras() => PermisoHelper.Tiene(User, PermisoCatalogo.ComprasFlujoAdmin);
    private Task<bool> EsEncargadoPlantaAsync(SqlConnection cn, int idPlanta) =>
        ComprasRequisicionesDatos.EsEncargadoAsync(cn, idPlanta, User?.Identity?.Name ?? "");

    /// <summary>(presupuesto del mes, gastado del mes) de la planta; null si la planta no tiene presupuesto este mes.</summary>
    private static async Task<(decimal presupuestoMensual, decimal gastado)?> PresupuestoPlantaAsync(SqlConnection cn, int idPlanta)
    {
        var hoy = DateTime.Today;
        var ini = new DateTime(hoy.Year, hoy.Month, 1);
        var techo = await ComprasRequisicionesDatos.PresupuestoPlantaMesAsync(cn, idPlanta, hoy.Year, hoy.Month);
        if (techo is not > 0m) return null;
        var compras = await ComprasRequisicionesDatos.ComprasPorPlantaAsync(cn, ini, ini.AddMonths(1));
        return (techo.Value, compras.TryGetValue(idPlanta, out var c) ? c.gastado : 0m);
    }

    /// <summary>Lo ordenado y lo facturado (netos) de las OC vigentes que generaron las líneas.</summary>
    private static async Task<object> RealAsync(SqlConnection cn, List<RecReqLinRow> lineas)
    {
        decimal ordenado = 0m, facturado = 0m;
        foreach (var oc in lineas.Where(l => l.OcDocumentId != null && !l.OcBorrada).Select(l => l.OcDocumentId!.Value).Distinct())
        {
            ordenado += (await ComprasRequisicionesDatos.OcResumenAsync(cn, oc)).neto;
            var facs = await ComprasRequisicionesDatos.FacturasDeOcAsync(cn, oc);
            if (facs.Count > 0) facturado += await ComprasRequisicionesDatos.FacturadoNetoAsync(cn, facs);
        }
        return new { ordenado = Math.Round(ordenado, 2), facturado = Math.Round(facturado, 2) };
    }
}
