/*
 * Decides whether an uploaded file's leading bytes agree with its declared extension, and
 * separately maps attachment extensions to MIME types. ContenidoCoincide reads only a few header
 * bytes, so the caller can pass just the start of the file. AdjuntosCorreo is a plain lookup and
 * never calls the content check.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Validación de archivos subidos en Finanzas. La extensión no basta (un
/// .exe renombrado como .pdf la pasa), así que se cruza con la cabecera
/// binaria real del archivo (<see cref="ContenidoCoincide"/>).
/// </summary>
public static class ArchivosContraRecibo
{
    /// <summary>
    /// Keys include the leading dot and compare case-insensitively, so ".PDF" and ".pdf" return the
    /// same MIME type. Every key here also has a branch in ContenidoCoincide.
    /// </summary>
    public static readonly IReadOnlyDictionary<string, string> AdjuntosCorreo =
        new Dictionary<string, string>(System.StringComparer.OrdinalIgnoreCase)
        {
            [".pdf"] = "application/pdf",
            [".xlsx"] = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
            [".xml"] = "application/xml",
            [".jpg"] = "image/jpeg",
            [".jpeg"] = "image/jpeg",
            [".png"] = "image/png",
            [".tif"] = "image/tiff",
            [".tiff"] = "image/tiff",
            [".webp"] = "image/webp",
            [".zip"] = "application/zip",
            [".docx"] = "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
        };

    /// <summary>
    /// ¿Los primeros bytes del archivo corresponden a la extensión
    /// declarada? Limita subir ejecutables o scripts disfrazados.
    /// </summary>
    public static bool ContenidoCoincide(string ext, byte[] d)
    {
        // A null extension becomes empty and falls to the default branch, so it is rejected.
        // Lowercasing lets ".JPG" match the ".jpg" case.
        string e = (ext ?? "").ToLowerInvariant();
        switch (e)
        {
            case ".pdf":
                // Each branch tests the length first, so a short or empty array returns false
                // instead of indexing past its end.
                return d.Length >= 4 && d[0] == '%' && d[1] == 'P' && d[2] == 'D' && d[3] == 'F';
            case ".jpg":
            case ".jpeg":
                return d.Length >= 3 && d[0] == 0xFF && d[1] == 0xD8 && d[2] == 0xFF;
            case ".png":
                return d.Length >= 8 && d[0] == 0x89 && d[1] == 'P' && d[2] == 'N' && d[3] == 'G';
            case ".tif":
            case ".tiff":
                // Accepts either the II or the MM byte-order marker, each followed by the two
                // version bytes in its own order.
                return d.Length >= 4
                    && ((d[0] == 'I' && d[1] == 'I' && d[2] == 0x2A && d[3] == 0)
                        || (d[0] == 'M' && d[1] == 'M' && d[2] == 0 && d[3] == 0x2A));
            case ".webp":
                // WEBP is a RIFF container: bytes 0–3 read RIFF and bytes 8–11 read WEBP. Bytes
                // 4–7 hold a size and are not checked.
                return d.Length >= 12 && d[0] == 'R' && d[1] == 'I' && d[2] == 'F' && d[3] == 'F'
                    && d[8] == 'W' && d[9] == 'E' && d[10] == 'B' && d[11] == 'P';
            case ".zip":
            case ".xlsx":
            case ".docx":
                // xlsx and docx are ZIP packages, so all three share one check: the two PK bytes
                // plus the third byte. A plain ZIP renamed to .docx therefore passes.
                return d.Length >= 4 && d[0] == 'P' && d[1] == 'K' && (d[2] == 3 || d[2] == 5 || d[2] == 7);
            case ".xml":
                {
                    // El XML puede venir precedido de BOM o espacios.
                    int i = d.Length >= 3 && d[0] == 0xEF && d[1] == 0xBB && d[2] == 0xBF ? 3 : 0;
                    while (i < d.Length && (d[i] == ' ' || d[i] == '\t' || d[i] == '\r' || d[i] == '\n')) i++;
                    // Example: the bytes EF BB BF 20 0A 3C skip the BOM to index 3, skip the space
                    // and newline to index 5, and find '<'. Input made only of BOM and whitespace
                    // returns false.
                    return i < d.Length && d[i] == '<';
                }
            default:
                // Any other extension is rejected, including one written without its dot.
                return false;
        }
    }
}
