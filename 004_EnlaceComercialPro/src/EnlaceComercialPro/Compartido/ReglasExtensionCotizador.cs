/*
 * Compile-only stand-in for ReglasExtensionCotizador (used by Despacho.TextoDeCuatroTextos, selector 2): the
 * installation script of the quoter extension is not in the source, so ScriptInstalacion answers "".
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class ReglasExtensionCotizador
{
    public static string ScriptInstalacion(string a, string b, string c, string d) => "";

    // Despacho.DispatchString selectors 76 and 77 and Despacho.TextoDeTresTextos selectors 4 and 5: the extension's
    // served secret, PowerShell literal, public URL and updates manifest are not in the source
    // either, so these answer "" too.
    public static string SecretoDeServido(string a) => "";

    public static string PsLit(string a) => "";

    public static string UrlPublica(string a, string b, string c) => "";

    public static string UpdatesXml(string a, string b, string c) => "";
}
