/*
 * Saving the uploaded logos for the module's ConfiguracionController: the panel logo of a company
 * and the general logo, through LogoEmpresaArchivos. Written from its callers.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ConfiguracionServicioLogos
{
    public static Task GuardarLogoPanelAsync(this ConfiguracionServicio _, string empresa, byte[] datos) =>
        LogoEmpresaArchivos.GuardarDeEmpresaAsync(empresa, datos);

    /// <summary>Guarda el logo general y devuelve su dirección pública.</summary>
    public static async Task<string> GuardarLogoClienteAsync(this ConfiguracionServicio _, byte[] datos,
        string webRootPath, string contentRootPath)
    {
        await LogoEmpresaArchivos.GuardarGeneralAsync(webRootPath, contentRootPath, datos);
        return LogoEmpresaPropia.LogoGeneral;
    }
}
