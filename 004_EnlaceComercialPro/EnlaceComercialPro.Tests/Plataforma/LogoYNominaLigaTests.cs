/*
 * Covers the company-logo file helpers and the payroll-base cookie. EsImagenSegura judges a file
 * by its content, QuitarAsync deletes a company's own logo folder, and NominaLiga.Guardar sets one
 * cookie and expires another on the response.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The company-logo files (BriteVex copy check, removing a company's own logo) and the payroll-base cookie.</summary>
public class LogoYNominaLigaTests
{
    [Fact]
    public void La_copia_del_logo_de_BriteVex_solo_acepta_una_imagen_verdadera()
    {
        var dir = Directory.CreateTempSubdirectory().FullName;
        var png = Path.Combine(dir, "logo.png");
        var falso = Path.Combine(dir, "falso.png");
        // These eight bytes are only the PNG signature. The second file has a .png name but text
        // content, so the bytes alone decide the result.
        File.WriteAllBytes(png, [0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A]);
        File.WriteAllText(falso, "<script>");

        Assert.True(LogoEmpresaBritevex.EsImagenSegura(png));
        Assert.False(LogoEmpresaBritevex.EsImagenSegura(falso));
    }

    [Fact]
    public async Task Quitar_el_logo_propio_borra_la_carpeta_de_la_empresa()
    {
        // The null-forgiving operator relies on imgEmpresasDir being set once the host has
        // started. The folder name is specific to this test, so deleting it touches no other
        // company's folder.
        var carpeta = Path.Combine(LogoEmpresaRuta.imgEmpresasDir!, "EMP_PRUEBA_LOGO");
        Directory.CreateDirectory(carpeta);
        File.WriteAllText(Path.Combine(carpeta, "logo.png"), "x");

        await LogoEmpresaPropia.QuitarAsync("EMP_PRUEBA_LOGO",
            PortalHost.Instancia.Fabrica.Services.GetRequiredService<ILogoAssetService>(), "", "admin");

        Assert.False(Directory.Exists(carpeta));
    }

    [Fact]
    public void Guardar_la_base_de_nomina_borra_la_cookie_de_la_empresa_de_la_peticion()
    {
        var http = new DefaultHttpContext();
        // Guardar takes the company from Items["TenantId"], and that value names the per-company
        // cookie it clears.
        http.Items["TenantId"] = "EMP1";

        NominaLiga.Guardar(http, "NOM_EMP1");

        var cookies = http.Response.Headers.SetCookie.ToString();
        Assert.Contains("ECP_NominaEmpresa=NOM_EMP1", cookies);
        // An empty value in Set-Cookie expires the per-company cookie, while the shared cookie
        // takes the new base.
        Assert.Contains("ECP_NominaEmpresa_EMP1=;", cookies);
    }
}
