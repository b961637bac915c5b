/*
 * Validates the JSON payload for editing a customer type and returns the message for the first
 * rule that fails, or null when valid. The checks run in order: structure and id, then name, then
 * percentage. On success the values read are left in the out parameters.
 */
using System.Linq;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>
/// Reglas puras del módulo Tipo de cliente: parseo y validación del JSON del
/// cliente. Aquí no hay SQL ni HTTP, así que el contrato se prueba sin DB.
/// </summary>
public static class ReglasTipoCliente
{
    /// <summary>Mensaje genérico de error del módulo.</summary>
    public const string MsgDatos = "Datos incompletos o inválidos.";
    /// <summary>Mensaje de nombre vacío o mayor a <see cref="MaxNombre"/>.</summary>
    public const string MsgNombre = "El nombre es obligatorio (máximo 50 caracteres).";
    /// <summary>Mensaje de porcentaje fuera de rango.</summary>
    public const string MsgPorcentaje = "El porcentaje debe estar entre -100 y 1000.";
    /// <summary>Mensaje cuando el tipo no existe o fue eliminado.</summary>
    public const string MsgNoExiste = "El tipo de cliente no existe o fue eliminado.";
    /// <summary>Mensaje de éxito.</summary>
    public const string MsgListo = "Tipo de cliente actualizado.";

    /// <summary>Longitud máxima del nombre del tipo de cliente.</summary>
    public const int MaxNombre = 50;
    /// <summary>Límite inferior del porcentaje.</summary>
    public const double MinPct = -100;
    /// <summary>Límite superior del porcentaje.</summary>
    public const double MaxPct = 1000;

    /// <summary>
    /// Valida el JSON <c>{ intID, nombre, porcentaje }</c> y entrega los valores
    /// leídos (nombre sin espacios alrededor). Devuelve el mensaje de error, o
    /// <see langword="null"/> si los datos son válidos.
    /// </summary>
    public static string? Validar(
        JsonElement data, out long id, out string nombre, out double porcentaje)
    {
        // The outputs are reset first, so a failed call always leaves 0, an empty name and 0.
        id = 0;
        nombre = "";
        porcentaje = 0;

        // Short-circuiting means each property is read only after the earlier checks pass. intID
        // must be an integer above 0 that fits a long, so 3.5, 0 or a quoted number fail here.
        if (data.ValueKind != JsonValueKind.Object
            || !data.TryGetProperty("intID", out var vid) || vid.ValueKind != JsonValueKind.Number || !vid.TryGetInt64(out id) || id <= 0
            || !data.TryGetProperty("nombre", out var vnom) || vnom.ValueKind != JsonValueKind.String
            || !data.TryGetProperty("porcentaje", out var vpct) || vpct.ValueKind != JsonValueKind.Number || !vpct.TryGetDouble(out porcentaje))
        {
            return MsgDatos;
        }

        nombre = (vnom.GetString() ?? "").Trim();
        // Se rechaza en lugar de truncar; los caracteres de control tampoco se aceptan.
        if (nombre.Length == 0 || nombre.Length > MaxNombre || nombre.Any(char.IsControl))
        {
            return MsgNombre;
        }

        // Both limits are inclusive: -100 and 1000 pass, while 1000.5 fails.
        if (double.IsNaN(porcentaje) || porcentaje < MinPct || porcentaje > MaxPct)
        {
            return MsgPorcentaje;
        }

        return null;
    }
}
