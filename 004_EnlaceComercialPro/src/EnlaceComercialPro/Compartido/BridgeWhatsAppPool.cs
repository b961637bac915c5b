/*
 * Splitting of an incoming WhatsApp Cloud API webhook body by the receiving number, as
 * WhatsAppNumeros.DividirPorNumero uses it (written from its caller). Each change of each entry is
 * grouped under its value.metadata.phone_number_id; every group becomes a body of the same shape
 * (object, entry[].id, entry[].changes[]) holding only that number's changes. A body that is not such
 * JSON comes back whole, under an empty number.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace EnlaceSuite.Shared.Modelos.WhatsApp;

public static class BridgeWhatsAppPool
{
    public static List<(string numero, string cadena)> TryDividirPorNumero(string rawBody)
    {
        try
        {
            var raiz = JsonNode.Parse(rawBody) as JsonObject;
            if (raiz?["entry"] is not JsonArray entradas) return new() { ("", rawBody) };
            var grupos = new Dictionary<string, JsonArray>(StringComparer.Ordinal);
            var orden = new List<string>();
            foreach (var entrada in entradas.OfType<JsonObject>())
            {
                if (entrada["changes"] is not JsonArray cambios) continue;
                foreach (var cambio in cambios.OfType<JsonObject>())
                {
                    var numero = cambio["value"]?["metadata"]?["phone_number_id"]?.GetValue<string>() ?? "";
                    if (!grupos.TryGetValue(numero, out var lista)) { grupos[numero] = lista = new JsonArray(); orden.Add(numero); }
                    lista.Add(new JsonObject { ["id"] = entrada["id"]?.DeepClone(), ["changes"] = new JsonArray(cambio.DeepClone()) });
                }
            }
            if (orden.Count == 0) return new() { ("", rawBody) };
            return orden.Select(n => (n, new JsonObject { ["object"] = raiz["object"]?.DeepClone(), ["entry"] = grupos[n] }.ToJsonString())).ToList();
        }
        catch (JsonException)
        {
            return new() { ("", rawBody) };
        }
    }
}
