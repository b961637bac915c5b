/*
 * Compile-only stand-in for the statements of ComprasFlujoController pieces brought in with the ninth wave
 * (the helper file ComprasFlujoController.PiezasB.cs) whose text is not in the source and whose tables
 * can't be seen: every member answers "", so those reads do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras;

internal static class ComprasFlujoPiezasSql
{
    /// <summary>Registros del flujo de un cliente (@clienteId).</summary>
    internal static string ListarPorCliente => "";
    /// <summary>Historial de compras capturadas desde XML (@q opcional).</summary>
    internal static string HistorialCompras => "";
    /// <summary>Estatus de la orden de compra @oc.</summary>
    internal static string EstatusOrdenCompra => "";
    /// <summary>Base e IVA recibidos (Base, Iva) de la orden de compra @oc.</summary>
    internal static string BaseRecibidaOrdenCompra => "";
    /// <summary>Referencia (@referencia = Serie+Folio) y UUID (@uuid) del documento @id.</summary>
    internal static string ReferenciaDocumento => "";
    /// <summary>Marca aprobado el CFDI recibido @uuid.</summary>
    internal static string MarcarCfdiAprobado => "";
    /// <summary>Estatus (@estatus: 1 factura, 2 nota de crédito) del proveedor @proveedorId.</summary>
    internal static string EstatusProveedor => "";
}
