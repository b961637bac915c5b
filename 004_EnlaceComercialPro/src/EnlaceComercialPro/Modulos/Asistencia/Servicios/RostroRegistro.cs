/*
 * Links analysis results to RostroServicio. The two checks unpack an Analisis and pass its fields
 * to the service's rules, and a missing signature turns into null arguments. GuardarAsync writes
 * the photo under the rostros folder first, then stores the signature bytes and the relative path
 * through the service.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using OpenCvSharp;

/// <summary>Comprobaciones y guardado del reconocimiento facial, comunes a los caminos que guardan un rostro.</summary>
public static class RostroRegistro
{
    /// <summary>Lo que un <see cref="RostroServicio.Analisis"/> impide guardar, o <c>null</c> si sirve.</summary>
    public static string? ErrorCalidad(RostroServicio.Analisis a) =>
        RostroReglas.ErrorCalidad(a.Error, a.Caras, a.Rasgos is not null, a.AnchoPx, a.Giro, a.Brillo, a.Nitidez, a.SegundaRel);
    /// <summary>Motivo por el que dos tomas no prueban una toma en directo, o <c>null</c> si prueban la toma.</summary>
    public static string? ErrorMovimiento(RostroServicio.Analisis frente, RostroServicio.Analisis giro,
            double umbral, double giroMin) =>
        RostroReglas.ErrorMovimiento(
            frente.Rasgos is not null && giro.Rasgos is not null ? RostroMotor.Coseno(frente.Rasgos, giro.Rasgos) : null,
            frente.Rasgos is not null ? frente.Giro : null, giro.Giro, umbral, giroMin);

    /// <summary>Guarda la imagen en disco, retirando la de la otra extensión, y registra la firma.</summary>
    public static async Task GuardarAsync(SqlConnection db, string raiz, int expedienteId,
            byte[] imagen, bool png, float[] rasgos, string origen, DateTime consentimiento, string usuario)
    {
        // The name is the record id followed by toma and the extension, so id 42 with png gives
        // rostros/42toma.png. The database stores this relative path.
        string rel = Path.Combine("rostros", expedienteId + (png ? "toma.png" : "toma.jpg"));
        string dest = Path.GetFullPath(Path.Combine(raiz, rel));
        Directory.CreateDirectory(Path.GetDirectoryName(dest)!);
        // Deletes the copy with the other extension so that one photo per record remains. Full
        // paths are compared case-insensitively so the file about to be written is never deleted.
        foreach (var otro in new[] { "toma.jpg", "toma.png" })
        {
            string ruta = Path.Combine(raiz, "rostros", expedienteId + otro);
            if (!string.Equals(Path.GetFullPath(ruta), dest, StringComparison.OrdinalIgnoreCase) && File.Exists(ruta))
                File.Delete(ruta);
        }
        await File.WriteAllBytesAsync(dest, imagen);
        // The origin text is cut to 200 characters, and the consent value keeps only its date.
        await Datos.RostrosDatos.GuardarAsync(db, expedienteId, RostroMotor.ABytes(rasgos), rel,
            origen.Length > 200 ? origen[..200] : origen, consentimiento.Date, usuario);
    }
}
