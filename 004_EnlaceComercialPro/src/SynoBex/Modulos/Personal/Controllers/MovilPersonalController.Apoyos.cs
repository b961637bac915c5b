/*
 * Written from its caller (MovilPersonalController): the helpers it names, joined to the HR mobile
 * rules that stand in ReglasMovilPersonal and to the web side (ExpedientesPersonalController's type
 * sniffing, MovilPersonalServicio.TextoPdf, the AI settings AltaDocumentosServicio reads). The Json*
 * readers take a value from a result's payload by its serialized name.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using Microsoft.Extensions.Configuration;
using SynoBex.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Controllers;

internal static class MovilRespuestas
{
    private static JsonElement? Propiedad(object? v, string k)
    {
        try { return JsonSerializer.SerializeToElement(v).TryGetProperty(k, out var p) ? p : null; }
        catch { return null; }
    }

    public static string? JsonString(this object? v, string k) =>
        k == "Message" ? ReglasMovilPersonal.LeerMensaje(v!) : Propiedad(v, k) is { ValueKind: JsonValueKind.String } p ? p.GetString() : null;

    public static int? JsonInt(this object? v, string k) =>
        Propiedad(v, k) is { ValueKind: JsonValueKind.Number } p && p.TryGetInt32(out var n) ? n : null;

    public static bool JsonBool(this object? v, string k) => ReglasMovilPersonal.LeerBool(v!, k);
}

internal static class MovilValidationService
{
    /// <summary>Mensaje con los campos requeridos que vienen vacíos; null si están todos.</summary>
    public static string? ValidarRequerido(object? o, params string[] campos)
    {
        if (o is null) return "Faltan los datos de la solicitud.";
        var faltan = campos.Where(c => o.GetType().GetProperty(c)?.GetValue(o) is null or string { Length: 0 }).ToList();
        return faltan.Count == 0 ? null : "Falta: " + string.Join(", ", faltan) + ".";
    }
}

internal static class EmpleadoInternoLegacyServicio
{
    /// <summary>Notas con el rastro del cambio (la baja) al final.</summary>
    public static string AppendCambio(string? previas, string cambio, string motivo, string? notas) =>
        ReglasMovilPersonal.NotasConBaja(previas ?? "", DateTime.Now, motivo, notas ?? "");
}

internal static class EmpleadoRequisitosImssServicio
{
    public static List<string> Validar(ExpedienteDto e) =>
        ReglasMovilPersonal.FaltanParaAlta(e) is { Count: > 0 } f ? [ReglasMovilPersonal.MensajeFaltanAlta(f)] : [];
}

internal static class ImagenIaAYUTool
{
    /// <summary>(formato, mime) por los primeros bytes: pdf, jpg, png o webp; null si no es ninguno.</summary>
    public static (string, string)? NormalizarMimeAdjunto(byte[] bytes) =>
        ExpedientesPersonalController.DetectarTipo(bytes) is { } t ? (t.ext.TrimStart('.'), t.mime) : null;
}

internal static class DocumentoEmpleadoLecturaServicio
{
    public static string ExtraerTextoPdf(byte[] bytes) =>
        EnlaceComercialPro.Modulos.Personal.Servicios.MovilPersonalServicio.TextoPdf(bytes);

    /// <summary>Datos del empleado de una respuesta JSON de la IA o del texto de un PDF.</summary>
    public static DocumentoEmpleadoTexto Interpretar(string texto) =>
        ReglasMovilPersonal.ErrorRespuestaIa(texto) is null ? ReglasMovilPersonal.DesdeRespuestaIa(texto) : ReglasMovilPersonal.Parsear(texto);

    public static string? DiagnosticarFalloIa(string respuesta) => ReglasMovilPersonal.ErrorRespuestaIa(respuesta);
}

internal static class EmpleadoLecturaGratedServicio
{
    /// <summary>Proveedor de IA utilizable: AI:Enabled y AI:HasModel, como lo lee AltaDocumentosServicio.</summary>
    public static bool Configurado(IConfiguration config) =>
        config.GetValue<bool>("AI:Enabled") && config.GetValue<bool>("AI:HasModel");
}
