/*
 * Helpers for the product form. They normalize a barcode, read stock from a barcode reader's JSON
 * reply, build the prompt that asks a language model for SAT tax catalogue keys, and turn the
 * model's reply into a short list of suggestions. For suggestions, the raw reply goes through
 * EsErrorIa, then LimpiarRespuestaIa, then Sugerencias. Sugerencias returns null for unparseable
 * text and an empty list when no item carries a key. Every method is pure and takes its size
 * limits from the constants.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// Ayudas del formulario de producto: existencia leída por código de barras y
/// claves SAT sugeridas por IA a partir del nombre del producto.
/// </summary>
public static class ReglasProductosAyudas
{
    /// <summary>Longitud máxima de un código de barras válido.</summary>
    public const int MaxCodigo = 60;
    /// <summary>Longitud máxima del nombre del producto usado en el prompt.</summary>
    public const int MaxProducto = 250;
    /// <summary>Cuántas claves sugiere como máximo el modelo.</summary>
    public const int MaxSugerencias = 5;
    /// <summary>Longitud máxima de la descripción de una clave SAT.</summary>
    public const int MaxDescripcion = 300;

    /// <summary>Normaliza un código de barras; null si está vacío o excede el máximo.</summary>
    public static string? CodigoValido(string? codigo)
    {
        // Null and blank input both become empty, so they return null just like over-long codes. A
        // 60-character code passes and a 61-character code does not.
        var c = (codigo ?? "").Trim();
        return c.Length == 0 || c.Length > MaxCodigo ? null : c;
    }

    /// <summary>
    /// Lee existencia del cuerpo JSON del lector: { "SITUACION": true, "EXIST": n }.
    /// Devuelve null si la situación no es exitosa o el cuerpo no es válido.
    /// </summary>
    public static double? LeerExistencia(string? cuerpo)
    {
        try
        {
            // Null or empty input makes Parse throw JsonException, which is caught, so every
            // unreadable body ends in null. Only a literal true SITUACION together with a numeric
            // EXIST yields a value; a string "true" or a quoted number does not.
            using var doc = JsonDocument.Parse(cuerpo ?? "");
            var raiz = doc.RootElement;
            if (raiz.ValueKind == JsonValueKind.Object
                && raiz.TryGetProperty("SITUACION", out var sit) && sit.ValueKind == JsonValueKind.True
                && raiz.TryGetProperty("EXIST", out var exist) && exist.ValueKind == JsonValueKind.Number)
            {
                return exist.GetDouble();
            }
        }
        catch (JsonException) { }
        return null;
    }

    /// <summary>Producto recortado y acotado a <see cref="MaxProducto"/> caracteres; null si queda vacío.</summary>
    public static string? ProductoValido(string? producto)
    {
        if (string.IsNullOrWhiteSpace(producto)) return null;
        var limpio = producto.Trim();
        // Longer names are cut to their first 250 characters rather than rejected.
        return limpio.Length > MaxProducto ? limpio[..MaxProducto] : limpio;
    }

    /// <summary>Arma el prompt que pide al modelo las claves SAT del producto.</summary>
    public static string PromptClaveSat(string producto) =>
        "Enumera un máximo de 5 códigos válidos SAT que correspondan específicamente con el producto "
        + $"{producto}, todos los códigos válidos que encuentres, solo enumera lo que encuentres sin ninguna "
        + "aclaración, redacción y descripción adicional; esta es la única respuesta que quiero que me des y sin "
        + "el debido formato: [{clave SAT 1, Descripción de Clave SAT 1},{clave SAT 2, Descripción de Clave SAT "
        + "2},{clave SAT 3, Descripción de Clave SAT 3},{clave SAT 4, Descripción de Clave SAT 4},{clave SAT 5, "
        + "Descripción de Clave SAT 5}]";

    /// <summary>
    /// Indica si la respuesta es un error: nula o armada con "ERROR -".
    /// </summary>
    public static bool EsErrorIa(string? respuesta) =>
        respuesta is null || respuesta.StartsWith("ERROR -", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Limpia la respuesta cruda del modelo hasta dejar el JSON arreglo puro,
    /// quitando el bloque de código que suele encerrarlo.
    /// </summary>
    public static string LimpiarRespuestaIa(string respuesta)
    {
        var limpia = respuesta.Trim();
        // The longer fence is tried first, so a ```json opening does not leave "json" behind. A
        // reply wrapped as ```json [ ... ] ``` ends as the bare array.
        if (limpia.StartsWith("```json")) limpia = limpia[7..];
        if (limpia.StartsWith("```")) limpia = limpia[3..];
        if (limpia.EndsWith("```")) limpia = limpia[..^3];
        return limpia.Trim();
    }

    /// <summary>
    /// Parsea el arreglo [{ "Clave", "Descripcion" }, ...] emitido por el modelo.
    /// Elementos sin clave se omiten; descripciones largas se recortan. Devuelve null
    /// si el JSON no es parseable, y lista vacía si no hay ninguna clave válida.
    /// </summary>
    public static List<SugerenciaClaveSat>? Sugerencias(string respuestaLimpia)
    {
        try
        {
            using var doc = JsonDocument.Parse(respuestaLimpia);
            if (doc.RootElement.ValueKind != JsonValueKind.Array) return null;

            var sugerencias = new List<SugerenciaClaveSat>();
            foreach (var item in doc.RootElement.EnumerateArray())
            {
                // Items that are not objects are skipped, and so are items whose Clave is missing,
                // not a string or empty. A missing or non-string Descripcion becomes an empty
                // description.
                if (item.ValueKind != JsonValueKind.Object) continue;
                var clave = item.TryGetProperty("Clave", out var c) && c.ValueKind == JsonValueKind.String
                    ? c.GetString() ?? "" : "";
                var descripcion = item.TryGetProperty("Descripcion", out var d) && d.ValueKind == JsonValueKind.String
                    ? d.GetString() ?? "" : "";
                if (clave.Length == 0) continue;

                sugerencias.Add(new SugerenciaClaveSat(
                    clave,
                    descripcion.Length > MaxDescripcion ? descripcion[..MaxDescripcion] : descripcion));
                // The loop stops once five suggestions are kept, so later items are never read.
                if (sugerencias.Count >= MaxSugerencias) break;
            }
            return sugerencias;
        }
        catch (JsonException)
        {
            return null;
        }
    }
}

/// <summary>Clave SAT sugerida por el modelo: clave + descripción del catálogo.</summary>
public sealed record SugerenciaClaveSat(string Clave, string Descripcion);
