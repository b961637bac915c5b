namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Texts and links sent to a worker's phone (implemented by AsistenciaWhatsAppService).</summary>
public interface IAsistenciaAvisos
{
    Task EnviarTextoAsync(string empresa, string telefono, string texto);
    Task EnviarEnlaceAsync(string empresa, string telefono, string texto, string boton, string url);
}
