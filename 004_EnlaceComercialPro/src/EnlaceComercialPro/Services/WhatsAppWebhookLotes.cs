/*
 * Splits one webhook delivery into one JSON payload per destination phone line. Every change under
 * entry[].changes[] is filed under the digits of its value.metadata.display_phone_number. Each
 * line's changes are then regrouped by their original entry id and wrapped in a fresh envelope
 * that keeps the top-level object field. Lines come out in the order they first appear, and a root
 * that is not a JSON object yields an empty list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Divide el payload del webhook de WhatsApp por telefono destino
    /// (metadata.display_phone_number) para que cada linea reciba solo sus eventos.
    /// </summary>
    public static class WhatsAppWebhookLotes
    {
        /// <summary>
        /// Keeps only digit characters, so "+52 55 1234-5678" becomes "525512345678" and null
        /// becomes an empty string.
        /// </summary>
        public static string Normalizar(string v)
        {
            return new string((v ?? "").Where(char.IsDigit).ToArray());
        }

        /// <summary>DividirPorNumero(rawBody): devuelve (numero, payloadJson) por fragmento.</summary>
        public static List<(string numero, string body)> DividirPorNumero(string rawBody)
        {
            var fragmentos = new List<(string numero, string body)>();

            // Malformed text makes JsonNode.Parse throw; a valid document whose root is an array
            // or scalar returns no fragments.
            var root = JsonNode.Parse(rawBody) as JsonObject;
            if (root == null) return fragmentos;

            // numero -> (id de entry, change) preservando orden de primera aparicion
            var porNumero = new Dictionary<string, List<(string obj, JsonNode value)>>(StringComparer.Ordinal);
            var ordenNumeros = new List<string>();

            var entries = root["entry"] as JsonArray;
            if (entries != null)
            {
                foreach (var entryNode in entries)
                {
                    if (!(entryNode is JsonObject entryObj)) continue;
                    var entryObj_obj = entryObj["id"]?.ToString();
                    var changes = entryObj["changes"] as JsonArray;
                    if (changes == null) continue;
                    foreach (var chNode in changes)
                    {
                        if (chNode == null) continue;
                        // A change without metadata normalizes to an empty key, so all such
                        // changes travel together in one fragment whose number is "".
                        var cVal = chNode["value"]?["metadata"]?["display_phone_number"]?.ToString();
                        var cNum = Normalizar(cVal);
                        if (!porNumero.TryGetValue(cNum, out var lista))
                        {
                            lista = new List<(string, JsonNode)>();
                            porNumero[cNum] = lista;
                            ordenNumeros.Add(cNum);
                        }
                        // The clone is needed because a JSON node can have only one parent, and
                        // this one is added to a new array below.
                        lista.Add((entryObj_obj, chNode.DeepClone()));
                    }
                }
            }

            var objEspecial = root["object"]?.ToString() ?? "whatsapp_business_account";

            foreach (var num in ordenNumeros)
            {
                var entriesNuevo = new JsonArray();
                // Changes that share an entry id merge into a single entry, even when they came
                // from separate entry objects; a missing id becomes "".
                foreach (var g in porNumero[num].GroupBy(x => x.obj ?? ""))
                {
                    var changesNuevos = new JsonArray();
                    foreach (var (_, val) in g)
                        changesNuevos.Add(val);
                    entriesNuevo.Add(new JsonObject
                    {
                        ["id"] = g.Key,
                        ["changes"] = changesNuevos
                    });
                }
                var sobreNuevo = new JsonObject
                {
                    ["object"] = objEspecial,
                    ["entry"] = entriesNuevo
                };
                fragmentos.Add((num, sobreNuevo.ToJsonString()));
            }

            return fragmentos;
        }
    }
}
