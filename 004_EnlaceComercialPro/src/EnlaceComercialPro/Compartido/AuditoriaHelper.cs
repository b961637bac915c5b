/*
 * What an action does with an exception it catches: log it with its area and action
 * (RegistroErrores), and answer the caller a generic message.
 */
namespace EnlaceComercialPro;

public static class AuditoriaHelper
{
    public const string MensajeErrorInterno = "Ocurrió un error interno. Intente de nuevo más tarde.";

    public static void RegistrarExcepcion(HttpContext context, Exception ex, string area, string accion)
        => context.RegistrarError(ex, area, accion);

    // One audit row of an action (FacturasSDKController.GenerarPolizas.cs), in the invoicing log the module writes.
    public static Task RegistrarAsync(System.Data.IDbConnection db, string usuario, string accion, string detalle, string? ip)
        => EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasBitacoraDatos.AuditarAsync(db, usuario, accion, detalle, ip);
}
