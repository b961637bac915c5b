/*
 * The change log of CatalogoProductosServicio under the names it uses, joined to the product audit
 * log that already exists (BitacoraProducto: Diff keeps the fields that changed, RegistrarAsync
 * writes them and never throws). Written from its caller.
 */
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

internal static class LogDb
{
    public static List<BitacoraProductoCambio> Cambios(params (string Campo, object? Anterior, object? Nuevo)[] campos) => BitacoraProducto.Diff(campos);

    public static Task EscribirCambioAsync(string cs, HttpContext? ctx, ILogger logger, string accion, long productId, string? productKey,
        IEnumerable<BitacoraProductoCambio> cambios) =>
        BitacoraProducto.RegistrarAsync(cs, ctx, logger, accion, productId, productKey, cambios);
}
