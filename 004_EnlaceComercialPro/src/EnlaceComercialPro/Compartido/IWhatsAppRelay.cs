namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>The staff WhatsApp relay as its callers use it (implemented by WhatsAppRelayClient).</summary>
public interface IWhatsAppRelay
{
    RelayEstado Estado { get; }
    bool EnUso { get; }
    string Numero { get; }
    void Desactivar();
    Task<(bool, bool, string)> ActivarAsync(string licenseKey);
    Task<(bool, int, string)> DirectorioAsync(IReadOnlyCollection<string> telefonos);
    Task<List<RelayMensaje>> BuzonAsync(CancellationToken ct);
    Task<(bool, bool, string)> EnviarAsync(string to, string texto, string boton = null, string url = null);
    string UrlPublica();
}
