namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Attendance answers to an incoming WhatsApp message (implemented by AsistenciaWhatsAppService).</summary>
public interface IAsistenciaWhatsApp
{
    Task<(bool Handled, string Texto, string Boton, string Url)> TryAsync(string telefono, string texto);
}
