/*
 * The integration credentials as the module's ConfiguracionController handles them: the masked view
 * and the save of CredencialesIntegracion, the checks and the MercadoPago mode of
 * ReglasConfiguracion. Written from its callers.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ServicioCredencialesOperativo
{
    public static object LeerEstado(IConfiguration config) => CredencialesIntegracion.Vista(config);

    public static ErrorCredenciales? ValidarRequest(CredencialesRequest? req) => ReglasConfiguracion.ValidarCredenciales(req!);

    public static Task GuardarGmailAsync(CredencialesRequest req) => CredencialesIntegracion.GuardarAsync(req);

    public static string ModoMercadoPago(string token) => ReglasConfiguracion.ModoMercadoPago(token);
}
