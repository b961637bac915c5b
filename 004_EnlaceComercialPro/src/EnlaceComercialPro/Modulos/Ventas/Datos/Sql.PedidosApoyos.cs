/*
 * Compile-only statements of the Sql table that the order helpers of PedidosController's pieces
 * ActualizarDetalle, ActualizarEstatus, PedidoInternet, Abaco, Facturar, NuevoPedido, Reactivar and ImagenPresupuesto read (PedidosApoyosDatos.cs, PedidosController.Apoyos.cs). Their contents are not in the
 * source: every member answers "", so those statements do not run here.
 */
namespace EnlaceComercialPro.Utilidades;

internal static partial class Sql
{
    internal static string PedidoAbaco => "";
    internal static string PedidoEmpleadoEnlace => "";
    internal static string PedidoInternetEmpleado => "";
    internal static string PedidoInternetReasignar => "";
    internal static string PresupuestoEventoGoogle => "";
    internal static string ModuloSiguienteNumero => "";
    internal static string PresupuestosModulosPedido => "";
    internal static string ModuloMenus => "";
    internal static string PedidoAccesoSubempresa => "";
    internal static string PedidoEdicion => "";
    internal static string PedidoGuardarDetalle => "";
    internal static string UsuarioSistema => "";
    internal static string FacturasRecalcular => "";
    internal static string PedidoLegacyLeer => "";
    internal static string PedidoLegacyUpsert => "";
    internal static string PedidoInventarioRestaurar => "";
    internal static string PedidoRelacionado => "";
    internal static string PedidoPartidasBritevex => "";
    internal static string PedidoSincronizarDocLorlerel => "";
    internal static string ClienteVendedorAsignado => "";
    internal static string PedidoMensajeCrear => "";
    internal static string PedidoMensajeAsociar => "";
    internal static string PedidoClienteNotificacion => "";
}
