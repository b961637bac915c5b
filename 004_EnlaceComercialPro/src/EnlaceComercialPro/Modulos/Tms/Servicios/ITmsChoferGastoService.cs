namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Captura de gastos que el operador envía por WhatsApp. Identifica al operador, elige su
/// viaje, audita el recibo y crea el gasto real + devuelve un resumen para responder por WhatsApp.
/// </summary>
public interface ITmsChoferGastoService
{
    /// <summary>(true, resumen) si se capturó; (false, motivo) si no se identificó o no hubo viaje.</summary>
    Task<(bool Ok, string Mensaje)> TryCapturarGastoAsync(string telefono, string texto, string? adjuntoUrl);
}
