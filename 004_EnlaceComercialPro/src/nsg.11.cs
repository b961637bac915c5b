/*
 * Piece of nsg for the start path while nsg.cs, nsg.4.cs and nsg.5.cs are out of the build.
 * dibs and dile are copies of those files' members, and dhzi carries only its arms that need
 * nothing outside the build: delete these three here when their files come in. dhzj is missing
 * from every nsg file and is written from its callers.
 */
internal static partial class nsg
{
    internal static bool dhzi(string? a, int b) => b switch
    {
        0 => string.IsNullOrEmpty(a),
        1 => string.IsNullOrWhiteSpace(a),
        3 => System.IO.File.Exists(a),
        5 => System.IO.Directory.Exists(a),
        7 => System.IO.Path.IsPathRooted(a),
        62 => System.IO.Path.IsPathFullyQualified(a),
        _ => string.IsNullOrEmpty(a),
    };

    internal static EnlaceComercialPro.Services.Maestra.CentroEmpresas dibs(int a) => a switch { 0 => EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia, _ => EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia };

    internal static void dile(string value1, string value2, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        switch (selector) {
            case 1: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Aplicar(value1, value2, logger); return;
            case 2: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Asegurar(value1, value2, logger); return;
            default: EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.Forzar(value1, value2, logger); return;
        }
    }

    /// <summary>Selector 3 gives the file name of a path; 0 and any other value the trimmed text.</summary>
    internal static string dhzj(string? a, int b) => b switch
    {
        3 => System.IO.Path.GetFileName(a ?? ""),
        _ => (a ?? "").Trim(),
    };
}
