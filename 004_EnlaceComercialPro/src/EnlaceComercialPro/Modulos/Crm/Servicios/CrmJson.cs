/*
 * Turns row objects into dictionaries whose keys follow System.Text.Json camelCase naming, ready
 * for JSON responses.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

public static class CrmJson
{
    /// <summary>Convierte cada fila (p.ej. de Dapper) a <see cref="Dictionary{TKey,TValue}"/> con claves camelCase.</summary>
    public static List<Dictionary<string, object?>> CamelRows(IEnumerable<object>? rows)
    {
        List<Dictionary<string, object?>> list = new();
        if (rows == null) return list;
        foreach (object r in rows)
        {
            // Rows that are not string-keyed dictionaries are skipped, and a null or empty input
            // gives an empty list.
            if (r is not IDictionary<string, object?> map) continue;
            Dictionary<string, object?> dict = new(map.Count);
            foreach (KeyValuePair<string, object?> kv in map) dict[Camel(kv.Key)] = kv.Value;
            list.Add(dict);
        }
        return list;
    }

    public static string Camel(string k)
    {
        JsonNamingPolicy p = JsonNamingPolicy.CamelCase;
        // For example, "ClienteId" becomes "clienteId".
        return p.ConvertName(k);
    }
}
