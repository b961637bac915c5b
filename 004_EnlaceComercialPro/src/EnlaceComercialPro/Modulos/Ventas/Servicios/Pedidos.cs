/*
 * The order statuses the order data classes and PedidosController compare against, written from
 * their callers (PedidosEstatusDatos, PedidosController.EstatusYMensajes); each constant holds its own name.
 */
namespace EnlaceComercialPro.Servicios;

public static class Pedidos
{
    public static class EstatusPedido
    {
        public const string Pendiente = "Pendiente";
        public const string Preparacion = "Preparacion";
        public const string Procesando = "Procesando";
        public const string Surtido = "Surtido";
        public const string Facturado = "Facturado";
        public const string Pagado = "Pagado";
        public const string Enviado = "Enviado";
        public const string Embarcado = "Embarcado";
        public const string Completado = "Completado";
        public const string Cancelado = "Cancelado";
    }
}
