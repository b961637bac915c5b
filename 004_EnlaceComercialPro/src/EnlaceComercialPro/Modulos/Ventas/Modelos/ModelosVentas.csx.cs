/*
 * Plain data shapes for sales orders: an immutable record bundling a mobile order's row,
 * purchase-order string, totals, line items and history, plus two mutable classes whose nullable
 * properties receive query results.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

public sealed record DetallePedidoMovil(
    PedidoMovilFila Fila,
    string OrdenCompra,
    TotalesPedidoMovil Totales,
    List<PartidaPedidoMovil> Partidas,
    IEnumerable<object> Historial);

public class PedidoDocBriteVexnfo
{
    public long? BusinessEntityID { get; set; }

    public int? ModuleID { get; set; }

    // The accounting document of the order (PedidosController.LeerDocLorlerelAsync).
    public long? DocumentId { get; set; }
    public string DocSerie { get; set; } = "";
    public string DocNumero { get; set; } = "";
    public string TipoDocumento { get; set; } = "";
    public bool YaRefacturado { get; set; }
    public string DocImpresionPath { get; set; } = "";
}

/// <summary>
/// Only IdPedido and FechaPedido are non-nullable, so if a mapper leaves them unset they hold 0 and
/// DateTime.MinValue.
/// </summary>
public class PedidoBandejaDto
{
    public int IdPedido { get; set; }

    public int? BusinessEntityID { get; set; }

    public string? Cliente { get; set; }

    public string? Planta { get; set; }

    public DateTime FechaPedido { get; set; }

    public string? Estatus { get; set; }

    public string? NotasCliente { get; set; }

    public string? DetalleJSON { get; set; }

    public string? CancelBritevexMotivo { get; set; }
}
