/*
 * Defines the data exchanged with the phone sales app: the result of registering an order,
 * tracking-list rows, status-change notices, computed totals and captured line items. Only
 * ResultadoPedidoMovil carries logic, and its three factories set Estado, Ok, IdPedido and Mensaje
 * together so each outcome has one consistent shape. The row classes have settable properties,
 * with non-null text properties defaulting to an empty string, while totals and line items are
 * immutable records.
 */
using System;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Resultado uniforme de las operaciones de pedidos desde el movil.
/// Estado: 201 = registrado o rechazado por validación (lo distingue Ok),
/// 409 = el equipo ya tenía un alta en curso. El sitio traduce
/// el Estado a su código HTTP.
/// </summary>
public sealed record ResultadoPedidoMovil(
    int Estado,
    bool Ok,
    int IdPedido,
    bool YaExistia,
    string? Mensaje)
{
    /// <summary>
    /// A validation rejection shares Estado 201 with success, so callers must check Ok; IdPedido
    /// stays 0 and YaExistia false because no order was recorded.
    /// </summary>
    public static ResultadoPedidoMovil Rechazo(string mensaje)
        => new(201, false, 0, false, mensaje);

    /// <summary>
    /// Uses 409 with a fixed message, keeping a concurrent submission from the same device distinct
    /// from a validation rejection.
    /// </summary>
    public static ResultadoPedidoMovil EnCurso()
        => new(409, false, 0, false,
            "El equipo ya tiene un alta de pedido en curso. Espera la respuesta de esa operación antes de enviar otra.");

    /// <summary>
    /// Passes yaExistia through unchanged and puts the id in the message, so id 57 gives "Pedido
    /// #57 registrado.".
    /// </summary>
    public static ResultadoPedidoMovil Creado(int id, bool yaExistia)
        => new(201, true, id, yaExistia, $"Pedido #{id} registrado.");
}

/// <summary>
/// Fila del listado de seguimiento para el movil.
/// </summary>
public sealed class PedidoMovilFila
{
    public int IdPedido { get; set; }
    public int ClienteId { get; set; }
    public string Cliente { get; set; } = "";
    public string Estatus { get; set; } = "";
    /// <summary>
    /// FechaPedido is nullable, so a row may have no order date, unlike FechaCambio in notices.
    /// </summary>
    public DateTime? FechaPedido { get; set; }
    public string? DetalleJSON { get; set; }
    public long? BriteVexDocumentIDPedido { get; set; }
    public long? BriteVexDocumentIDFactura { get; set; }
    public string? Planta { get; set; }
    public string? NotasCliente { get; set; }
    public string? Usuario { get; set; }
    public string? FolioPedido { get; set; }
    public string? FolioFactura { get; set; }
}

/// <summary>
/// Cambio de estatus reciente de un pedido, para avisar al vendedor del
/// celular.
/// </summary>
public sealed class AvisoMovilFila
{
    public int IdPedido { get; set; }
    public string EstatusNuevo { get; set; } = "";
    public DateTime FechaCambio { get; set; }
    public string Cliente { get; set; } = "";
}

/// <summary>
/// Totales calculados sobre las partidas del pedido.
/// </summary>
/// <param name="Subtotal">Importe sin IVA.</param>
/// <param name="Iva">IVA del pedido.</param>
/// <param name="Partidas">Número de partidas.</param>
public readonly record struct TotalesPedidoMovil(decimal Subtotal, decimal Iva, int Partidas);

/// <summary>Partida capturada en el celular.</summary>
/// <param name="Codigo">Clave del producto.</param>
/// <param name="Descripcion">Descripción mostrada.</param>
/// <param name="Cantidad">Unidades.</param>
/// <param name="Precio">Precio unitario.</param>
/// <param name="Descuento">Descuento de la partida.</param>
/// <param name="Comentario">Nota libre ligada a la partida.</param>
public sealed record PartidaPedidoMovil(
    string Codigo,
    string Descripcion,
    decimal Cantidad,
    decimal Precio,
    decimal Descuento,
    string Comentario);
