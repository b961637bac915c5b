/*
 * Where the companies' public logo copies live: imgempresas under the program's web root
 * (LogoEmpresaBritevex.RutaPublica names the same folder). Written from its callers.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class LogoEmpresaRuta
{
    public static string? imgEmpresasDir => Path.Combine(AppContext.BaseDirectory, "wwwroot", "imgempresas");
}
