/*
 * Compile-only stand-in: the extension's install-script template and its placeholders are not in the
 * source. TemplateCmd and Reemplazar answer "", so the install script comes out empty.
 */
namespace EnlaceComercialPro.Modulos.Soporte;

public static class ExtensionReg
{
    public const string TemplateCmd = "";

    public static string Reemplazar(string plantilla, string entrada, string baseUrl, string? version) => "";
}
