/*
 * Members of ComprasFlujoController that the pieces GenerarOrdenes (generar-oc), AfectarOc (afectar-oc, crear-orden),
 * ProxyBridge (the bridge proxy) and Bitacora (reprogramar-pago) call and that stand in no piece, written from
 * their callers: requisition reads joined to ComprasRequisicionesDatos, the app lock of
 * ComprasAppLockDatos, the plant link of AsignarPlantaCore, and the bridge calls through
 * ProxyAlBridge. The bridge routes of order creation and payment rescheduling, the hidden table
 * DLTZ and the stamp statements are not in the source: compile-only ("").
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>Tabla de cadenas ocultas de la pieza AfectarOc: compile-only, su contenido no está en la fuente.</summary>
    private static string DLTZ(int n) => "";

    /// <summary>Ruta del bridge para crear la OC: no está en la fuente (compile-only).</summary>
    private const string RutaCrearOrden = "";
    /// <summary>Ruta del bridge para reprogramar un pago: no está en la fuente (compile-only).</summary>
    private const string RutaReprogramarPago = "";

    private string UsuarioActual => User?.Identity?.Name ?? "";

    /// <summary>Parámetros de consulta de la llamada al bridge: el OpToken del cuerpo, si es válido.</summary>
    private static string QueryDeLlamada(JsonElement body) => RutaConOp("", OpTokenDe(body) ?? "");

    /// <summary>Crea la orden de compra en el bridge con el cuerpo recibido.</summary>
    private Task<IActionResult> CrearOrdenCore(JsonElement body) => ProxyAlBridge(RutaCrearOrden, body, "crear-orden");

    /// <summary>Reprograma el pago de un documento en el bridge.</summary>
    private Task<IActionResult> ReprogramarPagoCore(JsonElement body) => ProxyAlBridge(RutaReprogramarPago, body, "reprogramar-pago");

    /// <summary>Tras afectar la OC, guarda la planta pedida en el cuerpo sobre la OC que devolvió el bridge.</summary>
    private async Task PersistirPlantaOc(JsonElement body, IActionResult r)
    {
        var (ok, _, datos) = InfoResultado(r);
        var ocId = JsonLong(datos, "ocId", "documentId", "docId");
        var planta = JsonLong(body, DLTZ(31025));
        if (!ok || ocId <= 0 || planta <= 0) return;
        try
        {
            await AsignarPlantaCore(JsonSerializer.SerializeToElement(new { ordCompra = ocId, planta }));
        }
        catch (Exception ex) { _logger.LogWarning(ex, "No se pudo guardar la planta de la OC {OcId}", ocId); }
    }

    /// <summary>Autorizada para pago con fecha de pago ya pasada y saldo pendiente.</summary>
    private bool EsAutorizadaAtrasada(CxpFila f, DateTime hoy) =>
        string.Equals(f.AutEstado, CxpEstadoAprobado, StringComparison.OrdinalIgnoreCase)
        && f.AutFechaPago is { } pago && pago.Date < hoy.Date && f.Saldo > 0m;

    // ── Requisición → OC (GenerarOrdenes), joined to ComprasRequisicionesDatos ──
    private static Task<int> TomarCandadoAsync(SqlConnection db, string recurso) => ComprasAppLockDatos.TomarAsync(db, recurso);
    private static Task<RecReqRow?> CargarReqAsync(SqlConnection db, int id) => ComprasRequisicionesDatos.ObtenerAsync(db, id);
    private static Task<List<RecReqLinRow>> CargarLineasReqAsync(SqlConnection db, int id) => ComprasRequisicionesDatos.LineasConvertirAsync(db, id);
    private static Task<int> LigarLineasOcAsync(SqlConnection db, long ocId, List<int> lineaIds) => ComprasRequisicionesDatos.SellarOcAsync(db, ocId, lineaIds);
    private static Task<string?> FolioOcAsync(SqlConnection db, long ocId) => ComprasRequisicionesDatos.FolioOcAsync(db, ocId);
    private static Task<int> ContarPendientesAsync(SqlConnection db, int id) => ComprasRequisicionesDatos.PendientesConvertirAsync(db, id);
    private static Task<int> MarcarReqSurtidaAsync(SqlConnection db, int id, string usuario) => ComprasRequisicionesDatos.MarcarConvertidaAsync(db, id, usuario);

    private static async Task<bool> ExisteTimbreAsync(SqlConnection db, long docId) =>
        await db.ExecuteScalarAsync<int?>(ComprasFlujoOcFacturasSql.ExisteTimbre, new { DocumentID = docId }) > 0;

    private static Task<int> InsertarTimbreAsync(SqlConnection db, object timbre) => db.ExecuteAsync(ComprasFlujoOcFacturasSql.InsertarTimbre, timbre);

    // ── Bitacora ──
    /// <summary>Catálogo SAT de la pantalla (clave, nombre) como diccionario, para <see cref="Denorm(Dictionary{string, string}, string?)"/>.</summary>
    private static string Denorm(object[] cat, string? code) =>
        Denorm(cat.Select(o => JsonSerializer.SerializeToElement(o))
            .ToDictionary(e => e.GetProperty("clave").GetString() ?? "", e => e.GetProperty("nombre").GetString() ?? ""), code);

    /// <summary>Clave SAT con su nombre del catálogo ("clave — nombre"); sin nombre, la clave tal cual.</summary>
    private static async Task<string?> DenormClaveAsync(string? clave, Func<string, Task<string?>> buscar)
    {
        var k = (clave ?? "").Trim();
        if (k.Length == 0) return null;
        var nombre = await buscar(k);
        return string.IsNullOrWhiteSpace(nombre) ? k : $"{k} — {nombre.Trim()}";
    }
}

internal static class ComprasFlujoHttpContextExtensions
{
    public static string? GetClientIp(this HttpContext ctx) => ctx.GetClientIpAddress();
}
