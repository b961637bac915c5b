/*
 * Compile-only stand-in for ReglasExtensionCotizador (used by nsg.dico, selector 2): the
 * installation script of the quoter extension is not in the source, so ScriptInstalacion answers "".
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class ReglasExtensionCotizador
{
    public static string ScriptInstalacion(string a, string b, string c, string d) => "";
}
