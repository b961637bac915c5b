/*
 * Turns raw user input into the JSON body sent to the local agent and reads the agent's JSON
 * reply. The action is trimmed and lowercased, the key loses all whitespace, the sub name is
 * checked against a pattern and the portal port is read from a URL. CuerpoParaAgente compares the
 * action against lowercase literals exactly, so it expects the value already passed through
 * Accion. It returns either a body or one of the message constants, never both. LeerRespuesta and
 * DetalleBitacora then work on the agent's answer.
 */
using System.Text.RegularExpressions;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Reglas puras del módulo de Acceso a Internet: normalizan la acción, validan
// el nombre del sub y la clave, y arman y leen los mensajes del agente local.
public static class ReglasAccesoInternet
{
    public const int    PuertoPorDefecto        = 7279;
    public const string MsgClaveIncompleta      = "Escribe la clave de licencia completa.";
    public const string MsgNombreInvalido       = "Nombre no válido: solo minúsculas, números y guiones (2 a 42 caracteres, sin guion al inicio ni al final).";
    public const string MsgAccionInvalida       = "Acción no válida.";
    public const string MsgSinAgente            = "No se pudo consultar el agente de Enlace.";
    public const string MsgFallo                = "No se pudo completar la operación.";

    // Acción normalizada (minúsculas, sin espacios).
    public static string Accion(string? accion) =>
        (accion ?? "").Trim().ToLowerInvariant();

    // Nombre del sub: minúsculas, números y guiones, sin guion al inicio ni
    // al final.
    public static bool EsSubValido(string sub) =>
        SubValidoRegex.IsMatch(sub);

    // La clave se pega completa; se le quita cualquier blanco.
    public static string LimpiarClave(string? clave) =>
        Regex.Replace(clave ?? "", @"\s+", "");

    // Puerto del portal tomado de la URL de Kestrel. Si no se lee o se sale
    // de rango, cae a PuertoPorDefecto.
    public static int PuertoPortal(string? urlKestrel)
    {
        var m = AlNumerico.Match(urlKestrel ?? "");
        // Zero, or a value above 65535 such as 99999, falls back to PuertoPorDefecto just like an
        // unreadable URL.
        return (m.Success
                && int.TryParse(m.Groups[1].Value, out var p)
                && p > 0 && p < 65536)
            ? p
            : PuertoPorDefecto;
    }

    // Cuerpo que recibe el agente. "abrir" lleva la clave limpia, "crear"
    // lleva el sub, el puerto y si se reemplaza el conector, "cerrar" solo
    // la acción; cualquier otra acción se rechaza.
    public static (JsonObject? Body, string? Error) CuerpoParaAgente(
        string accion, string? sub, string? licenseKey, bool reemplazarConector, int puerto)
    {
        var body = new JsonObject { ["action"] = accion };
        if (accion == "abrir")
        {
            var limpia = LimpiarClave(licenseKey);
            // Length is counted after whitespace is removed: "ABCD EFGH" becomes "ABCDEFGH", eight
            // characters, and is accepted, while seven or sixty-five characters return
            // MsgClaveIncompleta.
            if (limpia.Length < 8 || limpia.Length > 64)
                return (null, MsgClaveIncompleta);
            body["licenseKey"] = limpia;
        }
        else if (accion == "crear")
        {
            // Trimmed and lowercased before the check, so " Mi-Tienda " is sent as "mi-tienda".
            var s = (sub ?? "").Trim().ToLowerInvariant();
            if (!EsSubValido(s))
                return (null, MsgNombreInvalido);
            body["sub"] = s;
            body["port"] = puerto.ToString();
            body["reemplazarConector"] = reemplazarConector;
        }
        else if (accion != "cerrar")
        {
            return (null, MsgAccionInvalida);
        }
        return (body, null);
    }

    // Lee "ok" y "error" de la respuesta del agente; si no es JSON válido
    // devuelve (false, null).
    public static (bool Ok, string? Error) LeerRespuesta(string? txt)
    {
        try
        {
            var n = JsonNode.Parse(txt ?? "");
            // A missing "ok" counts as false. A non-boolean "ok" or a non-string "error" makes
            // GetValue throw, which the catch turns into (false, null), as it does for empty text.
            return (n?["ok"]?.GetValue<bool>() == true, n?["error"]?.GetValue<string?>());
        }
        catch { return (false, null); }
    }

    // Detalle para la bitácora: el resultado seguido del sub pedido (al
    // crear) o del host. La clave nunca se guarda.
    public static string DetalleBitacora(string accion, bool ok, string? subPedido, string? host) =>
        (ok ? "creó " : "falló al crear ") + (accion == "crear" ? subPedido : host ?? "");

    /// <summary>
    /// Accepts 1 to 42 characters and never a hyphen at either end, so "a-b" passes and "ab-"
    /// fails.
    /// </summary>
    private static readonly Regex SubValidoRegex =
        new(@"^[a-zA-Z0-9](?:[a-z0-9-]{0,40}[a-z0-9])?$", RegexOptions.Compiled);
    private static readonly Regex AlNumerico =
        new(@":(\d+)(?:[/;]|$)", RegexOptions.Compiled);
}
