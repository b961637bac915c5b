/*
 * Defines an exception that wraps another exception under a fixed message.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>Error interno del servicio de pedido móvil.</summary>
public sealed class PedidoMovilException : Exception
{
    public PedidoMovilException(Exception inner) : base("Error interno al procesar el pedido.", inner) { }
}
