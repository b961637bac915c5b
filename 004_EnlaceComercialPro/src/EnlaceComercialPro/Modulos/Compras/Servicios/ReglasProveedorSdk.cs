/*
 * Stateless helpers for the supplier save flow: reading fields from the request JSON, the
 * postal-code and duplicate-check rules, the lock name, user messages, rewriting the body before
 * it is posted and reading the bridge reply. The service calls them in sequence and compares the
 * bridge message with CodigoNoEditable.
 */
using System.Text.Json;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Compras.Servicios;

/// <summary>Reglas puras del alta de proveedor.</summary>
public static class ReglasProveedorSdk
{
    public const string MsgError     = "Ocurrió un error al procesar la solicitud.";
    public const string MsgFaltaRfc  = "El RFC del proveedor es obligatorio.";
    public const string MsgFaltaNombre = "La razón social del proveedor es obligatoria.";
    public const string MsgCp        = "El código postal fiscal es obligatorio y debe tener 5 dígitos.";
    public const string MsgNoEditable = "El proveedor no existe o no se puede editar.";
    public const string MsgEnProceso = "Otra alta de proveedor con este RFC está en proceso. Intente de nuevo en unos segundos.";
    public const string MsgBridge    = "No se pudo guardar el proveedor en BriteVex. Intente de nuevo o contacte a soporte.";
    /// <summary>
    /// The service searches the bridge message for this code to answer 404 instead of 400.
    /// </summary>
    public const string CodigoNoEditable = "PROVEEDOR_NO_EDITABLE";

    /// <summary>
    /// Longest stretch of a bridge reply written to the log; a 2500-character reply is logged as
    /// its first 2000 characters.
    /// </summary>
    public const int MaxLog = 2000;

    public static string? RfcEnviado(JsonElement data)
    {
        // The slash-separated paths are tried in order, each as a property of that literal name
        // and then as nested objects, and the first holding a string wins; a non-string value
        // falls through to the next path, and null comes back if none match.
        foreach (var camino in new[] { "supplierFiscalData/rfc", "supplierData/rfc", "fiscalData/rfc" })
        {
            if (data.TryGetProperty(camino, out var v) && v.ValueKind == JsonValueKind.String)
                return v.GetString();
            v = data;
            var hallado = true;
            foreach (var parte in camino.Split('/'))
            {
                if (v.ValueKind != JsonValueKind.Object || !v.TryGetProperty(parte, out var sig))
                {
                    hallado = false;
                    break;
                }
                v = sig;
            }
            if (hallado && v.ValueKind == JsonValueKind.String)
                return v.GetString();
        }
        return null;
    }

    public static long BeId(JsonElement data)
    {
        // "id" is checked before "ID", and only a JSON number counts; a string "id" falls through
        // to "ID". A number that TryGetInt64 can't read, such as 12.5, leaves beId at 0, so the
        // payload is treated as new.
        long beId = 0;
        if (data.TryGetProperty("id", out var v) && v.ValueKind == JsonValueKind.Number)
            v.TryGetInt64(out beId);
        else if (data.TryGetProperty("ID", out var v2) && v2.ValueKind == JsonValueKind.Number)
            v2.TryGetInt64(out beId);
        return beId;
    }

    /// <summary>Lee una propiedad de texto recortada; vacía si falta o no es texto.</summary>
    public static string Texto(JsonElement data, string prop)
    {
        return data.TryGetProperty(prop, out var v) && v.ValueKind == JsonValueKind.String
            ? (v.GetString() ?? "").Trim()
            : "";
    }

    /// <summary>
    /// Callers pass text already trimmed by Texto; exactly five digits pass, so "0123", "123456"
    /// and empty fail.
    /// </summary>
    public static bool CpValido(string cp) => Regex.IsMatch(cp, @"^\d{5}$");

    /// <summary>
    /// Every tax ID comparison and lock name uses this form.
    /// </summary>
    public static string Normalizar(string rfc) => rfc.Trim().ToUpperInvariant();

    /// <summary>
    /// Each normalized tax ID gets its own lock name, so creations for different IDs don't wait on
    /// each other.
    /// </summary>
    public static string Candado(string rfcNorm) => $"CompraMilagros_PROVEEDOR_RFC_{rfcNorm}";

    /// <summary>El guard por RFC aplica sólo a altas nuevas (BeId &lt;= 0) con RFC informado
    /// y no genérico.</summary>
    public static bool RevisaDuplicadoAlta(long beId, string rfc, bool generico)
        => beId <= 0 && !string.IsNullOrWhiteSpace(rfc) && !generico;

    /// <summary>Mensaje de RFC inválido con la razón concreta.</summary>
    public static string MsgRfcInvalido(string detalle) => $"El RFC es inválido: {detalle}";

    /// <summary>Mensajes de RFC duplicado: en edición (el RFC ya es de otro proveedor) y en alta.</summary>
    public static string MsgOtroConRfc(string rfc, string nombre, long id)
        => $"El RFC {rfc} ya pertenece a {nombre} (ID {id}). Por favor dé de alta sólo los datos " +
           "correspondientes al cambio de razón social.";

    /// <summary>
    /// Message for the create path when the tax ID already exists; the double newlines split it
    /// into paragraphs for display.
    /// </summary>
    public static string MsgYaExiste(string rfc, string nombre, long id)
        => $"Ya existe un proveedor activo en BriteVex con su RFC: {rfc}, con nombre: {nombre} clave ID {id}.\n\n" +
           "Si el RFC es correcto, presione Enter o Esc o haga un clic en el encabezado " +
           "para cerrar este aviso y elija otro proveedor.\n\n" +
           "Modifique todos los datos sólo en caso de cambio de razón social o de domicilio " +
           "y ALTA de nuevos bancos.\n\n" +
           "Si requiere una ALTA completa por otras razones, NO ponga el RFC que aparece en este aviso.";

    /// <summary>Pone el tipo de persona en clasificationActivity, reemplazando el que mande el cliente.</summary>
    public static string ConTipoPersona(string raw, string tipoPersona)
    {
        // An empty person type leaves the body exactly as received.
        if (string.IsNullOrEmpty(tipoPersona)) return raw;
        using var doc = JsonDocument.Parse(raw);
        var mutable = new Dictionary<string, object?>();
        foreach (var p in doc.RootElement.EnumerateObject())
        {
            // The client's person type is dropped under any casing; the other values pass through
            // object deserialization and are written back unchanged. With "M",
            // {"a":1,"ClasificationActivity":"Z"} becomes {"a":1,"clasificationActivity":"M"}.
            if (!p.Name.Equals("clasificationActivity", StringComparison.OrdinalIgnoreCase))
                mutable[p.Name] = JsonSerializer.Deserialize<object?>(p.Value.GetRawText());
        }
        mutable["clasificationActivity"] = tipoPersona;
        return JsonSerializer.Serialize(mutable);
    }

    public static (bool ok, string? msg) LeerBridge(string content)
    {
        try
        {
            using var doc = JsonDocument.Parse(content);
            var root = doc.RootElement;
            // A reply that is JSON but not an object, such as an array, counts as failure with no
            // message.
            if (root.ValueKind != JsonValueKind.Object) return (false, null);
            // Only the literal true counts; "true" as a string or 1 gives false.
            bool ok = root.TryGetProperty("ok", out var okEl) && okEl.ValueKind == JsonValueKind.True;
            // A missing or non-string mensaje leaves msg null, so the caller falls back to the
            // generic bridge message.
            string? msg = root.TryGetProperty("mensaje", out var mEl) && mEl.ValueKind == JsonValueKind.String
                ? mEl.GetString() : null;
            // ok and msg are read independently, so a failed reply can still carry a message for
            // the caller to inspect.
            return (ok, msg);
        }
        catch (JsonException) { return (false, null); }
    }

    /// <summary>Recorta el cuerpo para el log a <see cref="MaxLog"/> caracteres.</summary>
    public static string ParaLog(string content)
        => content.Length <= MaxLog ? content : content[..MaxLog];
}
