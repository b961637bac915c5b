/*
 * Traffic/weather notice for a route (CartaPorteController.RutaTarifa, only with soloTarifa=false).
 * Written from its caller. The outside service's address is not in the source nor in the
 * program's settings, so the call fails with a message that the action reports as traficoError.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class EnlaceTraficoClient
{
    public static Task<AvisoTrafico?> ObtenerAvisoAsync(string ruta)
    {
        if (string.IsNullOrWhiteSpace(ruta)) throw new ArgumentException("Ruta vacía.", nameof(ruta));
        throw new InvalidOperationException("servicio de avisos no configurado.");
    }
}

public sealed class AvisoTrafico
{
    public string Ruta { get; set; } = "";
    public string Mensaje { get; set; } = "";
}
