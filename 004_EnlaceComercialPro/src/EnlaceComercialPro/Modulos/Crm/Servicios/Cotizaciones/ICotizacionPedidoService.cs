/*
 * Declares the contract for turning an accepted quote into an order and for reading its fiscal
 * trail, plus the result types those calls return. GenerarPedidoResult carries the outcome, the
 * order id and a message. TrazaFiscalDto carries the order, invoice and payment fields together
 * with one derived status.
 */
using System.Data;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
/// <summary>
/// Generación del Pedido a partir de una cotización Aceptada.
/// </summary>
public partial interface ICotizacionPedidoService
{
    /// <summary>
    /// The caller supplies an open connection and its transaction, and decides whether the work is
    /// committed. An idCuenta of null asks the implementation to resolve the account from the
    /// quote's client data.
    /// </summary>
    Task<GenerarPedidoResult> GenerarPedidoDesdeCotizacionAsync(
        IDbConnection conexion, IDbTransaction txn, int idCotizacion, int? idCuenta);
    /// <summary>Traza fiscal de la cotización — ciclo COTIZACIÓN → PEDIDO →
    /// FACTURA → COBRO. ESTADO de la trazabilidad: el
    /// ESTADO VA DONDE ESTÁ EL CICLO — con factura vinculada (Documentos) manda
    /// el documento (Folio/Uuid/Fecha viven ahí); sin factura vinculada, en el
    /// pedido. TIMBRADA (Documentos.Estado='1') vs DESAUTORIZADA
    /// (Documentos.Estado='0'): AddendaService es el único escritor, Statut del
    /// SAT en la API legacy timbratura/GetStatus (asíncronas) — CAMPOS Y
    /// TERMINOLOGÍA IDÉNTICOS al comprobante interno de devoluciones; sin
    /// factura vinculada → ciclo del pedido, máquina sola: Recibido →
    /// (En Autorizacion) Pendiente → Aprobado → Terminado. TOTAL const
    /// (CrmPedido.Total, no subtotal; no incluye IVA) y SIEMPRE VISIBLE
    /// (Total='0.00' es valor válido, no vacío).</summary>
    Task<TrazaFiscalDto> ObtenerTrazaFiscalAsync(IDbConnection conexion, int idCotizacion);
}
// ---------------------------------------------------------------------------
// Resultados
// ---------------------------------------------------------------------------
public class GenerarPedidoResult
{
    /// <summary>
    /// Ok can be true alongside a non-null Error when an order already existed for the quote;
    /// IdPedido then holds that existing order.
    /// </summary>
    public bool Ok { get; set; }
    public int? IdPedido { get; set; }
    public string? Error { get; set; }
    /// <summary>
    /// El cliente no está ligado a la oportunidad — el front debe pedir la empresa
    /// ya ligada y reintentar.
    /// </summary>
    public bool NecesitaVincular { get; set; }
}
// La máquina sola de 4 estados: Recibido → (En
// Autorizacion) Pendiente → Aprobado → Terminado, estado VIVO derivado en
// cada consulta (sin estado cacheado). sinón Colores.cs: "Rechazado" de
// c.Estado ('Rechazado'/'Cancelado') deja de existir de cara a la
// trazabilidad (solo código interno que siga leyendo c.Estado directo). Sin
// línea de cobro ni notificaciones "factura lista" — la visibilidad inmediata
// es esta pantalla (cualquier cambio de aquí se escribe a bitácora, regla
// EBI). El PDF de la factura vive en la carpeta local del OpenNote de CRM
// (OpenNote.ArchivoFactura, el único escritor); el CFDI se envía por mail con
// su PDF/folio/CP (Cobros se amarran a futuro al Activo de la factura).
public class TrazaFiscalDto
{
    /// <summary>
    /// False only when the quote has no live order; the other fields then keep their defaults.
    /// </summary>
    public bool TienePedido { get; set; }
    public int? IdPedido { get; set; }
    // El ESTADO VA DONDE ESTÁ EL CICLO: con factura vinculada manda el
    // documento; sin ella, el ciclo del pedido (máquina que nace en "Recibido").
    public string Estado { get; set; } = "SinPedido"; // SinPedido|Recibido|Pendiente|Aprobado|Terminado|Cancelado|EnTramite|Timbrada|Desautorizada
    /// <summary>
    /// Display text set together with Estado; it stays empty for most order-cycle states.
    /// </summary>
    public string EstadoTexto { get; set; } = "";
    /// <summary>
    /// Folio, Uuid and Fecha come from the linked invoice and are null when no invoice is linked.
    /// </summary>
    public string? Folio { get; set; }
    public string? Uuid { get; set; }
    public DateTime? Fecha { get; set; }
    /// <summary>
    /// The order's stored Total; it is null only when no order row was found.
    /// </summary>
    public decimal? Total { get; set; }
    // Campos paralelos al comprobante interno de devoluciones.
    public long? DocumentIdFactura { get; set; }     // Documentos.IdFactura
    public string? CobroEstado { get; set; }          // Pendiente/EnRevision/Pagado/Condonado/Cancelado (Documentos.CobroEstado)
    public string? CobroInitPoint { get; set; }       // link MP del cobro vigente
    public string? EmpresaPedido { get; set; }        // sigla de Empresa (CrmPedido.IdEmpresaReceptora)
    public string? Error { get; set; }
}
