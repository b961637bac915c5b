/*
 * Piece of AsistenciaWhatsAppService written from its caller (AsistenciaWaRelayService): the reason
 * a worker gives for not coming, found by keywords in the message; null when the text gives none,
 * and the relay then answers with its greeting.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed partial class AsistenciaWhatsAppService
{
    private static readonly (string Motivo, string[] Palabras)[] Motivos =
    {
        ("enfermedad", new[] { "enfermo", "enferma", "enfermedad", "incapacidad", "imss", "fiebre", "hospital", "doctor", "medico", "cita medica" }),
        ("familiar", new[] { "familiar", "hijo", "hija", "mama", "papa", "fallecio", "funeral", "velorio" }),
        ("transporte", new[] { "trafico", "camion", "transporte", "accidente", "choque" }),
        ("tramite", new[] { "tramite", "permiso", "escuela" }),
    };

    /// <summary>Motivo de la falta que menciona el texto; null si no menciona ninguno.</summary>
    public static string? DetectarMotivo(string texto)
    {
        var t = " " + AsistenciaAiIntentParser.Normalizar(texto) + " ";
        foreach (var (motivo, palabras) in Motivos)
            if (palabras.Any(p => t.Contains(" " + p + " ")))
                return motivo;
        return null;
    }
}
