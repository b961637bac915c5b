/*
 * Logo assets: logo strings and a URL, per-company logo data as a nullable tuple of bytes and two
 * strings, cache invalidation, and footer injection into HTML.
 */
namespace EnlaceComercialPro.Services
{
    public interface ILogoAssetService
    {
        string EnlaceLogo();
        string EmpresaLogo();
        string EmpresaLogoUrl();
        (byte[] bytes, string mime, string huella)? LogoDeEmpresa(string empresa, string connectionString);
        void Invalidar();
        string InyectarPieGeneradoPor(string html);
    }
}
