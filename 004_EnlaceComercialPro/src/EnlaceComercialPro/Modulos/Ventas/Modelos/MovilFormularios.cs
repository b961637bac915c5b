/*
 * Request bodies the mobile app posts: a push token, a field order made of cart items with an
 * idempotency key, and a rejection reason. They carry no logic, so any checks on them happen where
 * they are received.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>Registro de token push del dispositivo.</summary>
public class MovilPushReq
{
    public string Token { get; set; }
}

/// <summary>Ítem del carrito capturado en campo.</summary>
public class MovilPartidaReq
{
    public int ProductoId { get; set; }
    public decimal Cantidad { get; set; }
    /// <summary>Nota de precio libre (opcional).</summary>
    public string? Comentario { get; set; }
}

/// <summary>Pedido capturado en la app móvil.</summary>
public class MovilPedidoReq
{
    public int ClienteId { get; set; }
    public string? Planta { get; set; }
    public string? Notas { get; set; }
    public string? OrdenCompra { get; set; }
    /// <summary>Clave generada por la app para evitar pedidos duplicados.</summary>
    public string ClaveIdempotencia { get; set; }
    /// <summary>
    /// Partidas has no initializer, so it is null unless the body supplies it.
    /// </summary>
    public List<MovilPartidaReq> Partidas { get; set; }
}

/// <summary>Motivo de rechazo.</summary>
public class MovilRechazoReq
{
    public string Motivo { get; set; }
}
