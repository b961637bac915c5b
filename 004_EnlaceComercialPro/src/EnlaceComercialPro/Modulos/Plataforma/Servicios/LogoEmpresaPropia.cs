/*
 * Deletes a company's own logo folder so that it falls back to LogoGeneral, then records the
 * action in that company's database; it also holds the fixed texts and action code for this step.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;
public static class LogoEmpresaPropia
{
    public const string LogoGeneral = "/img/logo_empresa.png";

    public const string MsgSinEmpresa = "No hay empresa activa.";
    public const string MsgQuitado = "Se quitó el logotipo de esta empresa; ahora usa el general.";
    public const string MsgError = "No se pudo quitar el logotipo.";

    public const string AccionQuitar = "QUITAR_LOGO_EMPRESA";

    public static string DetalleQuitado(string empresa) => $"Quitó el logotipo de {empresa}";

    public static async Task QuitarAsync(string empresa, EnlaceComercialPro.Services.ILogoAssetService logos,
        string connEmpresa, string usuario)
    {
        // Without this check an empty name would make dir the image folder itself, and every
        // company's logos would be deleted.
        if (empresa != null && empresa != "")
        {
            var dir = Path.Combine(LogoEmpresaRuta.imgEmpresasDir!, empresa);
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
        }
        // Invalidar is called even when no folder was removed.
        logos.Invalidar();

        // A failure to record the action is swallowed, so the removal still stands.
        try
        {
            using var cn = new SqlConnection(connEmpresa);
            await PerfilRepositorio.RegistrarAccionAsync(cn, usuario, AccionQuitar, DetalleQuitado(empresa));
        }
        catch { }
    }
}
