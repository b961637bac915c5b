/*
 * Checks a JSON payload for an own-company record and rebuilds it as normalized JSON.
 * PrepararAsync runs its checks in a fixed order: shape and id, required name, length and control
 * characters, the RFC validator, character sets, then two repository lookups on connection string
 * cs. The first failing check returns a Resultado with no body; a body is built only when every
 * check passes.
 */
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Ventas.Datos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static partial class EmpresasPropiasServicio
{
    // ── Preparar ──────────────────────────────────────────────────────────

    public static async Task<Resultado> PrepararAsync(string cs, JsonElement data)
    {
        if (data.ValueKind != JsonValueKind.Object)
            return Fallo(400, "Datos inválidos.");

        // A missing id, a non-numeric id, a fractional id or one outside the long range all leave
        // id at 0, so the record is handled as new.
        long id = 0;
        if (data.TryGetProperty("id", out var idEl) && idEl.ValueKind == JsonValueKind.Number)
            idEl.TryGetInt64(out id);
        if (id < 0) return Fallo(400, "Datos inválidos.");
        // Record 1 can never be edited, whatever the payload holds.
        if (id == 1)
            return Fallo(400, "El registro marcado como empresa principal es de solo lectura.");

        // Without DatosEnvio this is an undefined element, so Texto yields "" for every shipping
        // field.
        var de = data.TryGetProperty("DatosEnvio", out var det) ? det : default;
        var v = new Dictionary<string, string>
        {
            ["Nombre"]           = Texto(data, "Nombre"),
            ["Alias"]            = Texto(data, "Alias"),
            ["RFC"]              = Texto(data, "RFC").ToUpperInvariant().Replace(" ", ""),
            ["Razon_Social"]     = Texto(data, "Razon_Social"),
            ["Sitio_Web"]        = Texto(data, "Sitio_Web"),
            ["Sucursal"]         = Texto(data, "Sucursal"),
            ["Regimen_Fiscal"]   = Texto(data, "Regimen_Fiscal"),
            ["CP_Envio"]         = Texto(de, "CP_Envio"),
            ["Contacto_Envio"]   = Texto(de, "Contacto_Envio"),
            ["Empresa_Envio"]    = Texto(de, "Empresa_Envio"),
            ["Calle_Envio"]      = Texto(de, "Calle_Envio"),
            ["NoExt_Envio"]      = Texto(de, "NoExt_Envio"),
            ["NoInt_Envio"]      = Texto(de, "NoInt_Envio"),
            ["Colonia_Envio"]    = Texto(de, "Colonia_Envio"),
        };

        if (v["Nombre"].Length == 0)
            return Fallo(400, "El Nombre de la empresa es requerido.");

        // Values are already trimmed, so only inner control characters remain; "Acme\tSA" is
        // rejected here, and so is any field longer than 1000 characters.
        foreach (var kv in v)
            if (kv.Value.Length > 1000 || kv.Value.Any(char.IsControl))
                return Fallo(400, $"El campo {kv.Key} contiene caracteres inválidos.");

        // This runs before the character-set checks, so a bad RFC reports the validator's message
        // first.
        var rfc = RfcValidator.Validar(v["RFC"]);
        if (!rfc.EsValido) return Fallo(400, "RFC inválido: " + rfc.Mensaje);

        // Empty values pass these checks; the RFC was already uppercased with spaces removed, so
        // "abc 123" becomes "ABC123" and passes.
        if (v["CP_Envio"].Length > 0 && !Regex.IsMatch(v["CP_Envio"], @"^\d*$")) return Fallo(400, "El campo CP Envío contiene caracteres inválidos.");
        if (v["RFC"].Length > 0 && !Regex.IsMatch(v["RFC"], @"^[A-Z0-9]*$")) return Fallo(400, "El campo RFC contiene caracteres inválidos.");
        if (v["Regimen_Fiscal"].Length > 0 && !Regex.IsMatch(v["Regimen_Fiscal"], @"^\d*$")) return Fallo(400, "El campo Régimen Fiscal contiene caracteres inválidos.");

        // An id of 0 skips the existence lookup.
        if (id > 0)
        {
            bool existe = await EmpresasPropiasDatos.EsPropiaEditableAsync(cs, id);
            if (!existe) return Fallo(404, "No se encontró la empresa propia indicada.");
        }

        // Para RFCs regulares (no genéricos) se rechaza si ya está registrado en otra empresa
        if (!rfc.EsGenerico)
        {
            var rfcTexto = v["RFC"];
            // The current id is passed along with the RFC; a non-null result gives the conflicting
            // id in Item1.
            var duplicado = await EmpresasPropiasDatos.OtraConRfcAsync(cs, id, rfcTexto);
            if (duplicado is not null)
                return Fallo(409,
                    $"El RFC {rfcTexto} ya está registrado con {duplicado.Value.Item2}, id {duplicado.Value.Item1}.");
        }

        var cuerpo = new JsonObject {
            ["id"]=id,["Nombre"]=v["Nombre"],["Alias"]=v["Alias"],["RFC"]=v["RFC"],
            ["Razon_Social"]=v["Razon_Social"],["Sitio_Web"]=v["Sitio_Web"],
            ["Sucursal"]=v["Sucursal"],["Regimen_Fiscal"]=v["Regimen_Fiscal"],
            ["DatosEnvio"]=new JsonObject {
                ["CP_Envio"]=v["CP_Envio"],["Contacto_Envio"]=v["Contacto_Envio"],
                ["Empresa_Envio"]=v["Empresa_Envio"],["Calle_Envio"]=v["Calle_Envio"],
                ["NoExt_Envio"]=v["NoExt_Envio"],["NoInt_Envio"]=v["NoInt_Envio"],
                ["Colonia_Envio"]=v["Colonia_Envio"],
            }
        };

        // Agrega el tipo de persona detectado por el validador de RFC
        if (rfc.TipoPersona == "PFAE" || rfc.TipoPersona == "PM")
            cuerpo["TipoPersona"] = rfc.TipoPersona;

        // On success the message is always empty.
        return new Resultado(200, "", cuerpo);
    }

    /// <summary>
    /// Cuerpo is null on every failure.
    /// </summary>
    public sealed record Resultado(int Estado, string Mensaje, JsonObject? Cuerpo);

    private static Resultado Fallo(int e, string m) => new(e, m, null);
    /// <summary>
    /// Returns "" when o is not an object, the key is missing or the value is not a string, so
    /// numbers are never converted.
    /// </summary>
    private static string Texto(JsonElement o, string k) =>
        o.ValueKind == JsonValueKind.Object && o.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String ? (v.GetString() ?? "").Trim() : "";
}
