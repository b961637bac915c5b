/*
 * Written from its caller (CentrosDocumentosController): where the HR files are kept. The root is
 * the setting Rutas:ArchivosCentrosDocumentos, by default under the program's data folder
 * (%ProgramData%/EnlaceComercialPro_Data/Personal/CentrosDocumentos); each company gets the folder
 * named by its slug, cut down to one safe path segment.
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal;

internal sealed record RutasArchivos(string ArchivosCentrosDocumentos);

internal static class RutasArchivosExtensiones
{
    public static RutasArchivos Rutas(this IConfiguration cfg) => new(
        cfg["Rutas:ArchivosCentrosDocumentos"] is { Length: > 0 } r ? r
        : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "Personal", "CentrosDocumentos"));

    public static string Ruta(this string? segmento)
    {
        var limpio = string.Concat((segmento ?? "").Trim().Select(c => Path.GetInvalidFileNameChars().Contains(c) || c == '.' ? '_' : c));
        return limpio.Length == 0 ? "_" : limpio;
    }
}
