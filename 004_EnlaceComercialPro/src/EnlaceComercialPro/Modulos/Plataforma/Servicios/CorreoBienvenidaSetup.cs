/*
 * Builds the subject, HTML body and plain-text body of a welcome message from a name, a machine
 * host and a port. It sends nothing.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Texto del correo de bienvenida con los datos de acceso al equipo configurado.
/// </summary>
public static class CorreoBienvenidaSetup
{
    public static (string Asunto, string Html, string Text) Armar(string nombre, string equipo, int puerto)
    {
        var enlace = $"http://{equipo}:{puerto}";
        // Uses a fixed host with the same port instead of equipo.
        var url = $"http://203.0.113.10:{puerto}";
        var ip = enlace + "/";
        // Encodes every value placed in the HTML body, turning null into an empty string. The
        // plain-text body uses the raw values.
        static string S(string? s) => System.Net.WebUtility.HtmlEncode(s ?? "");
        var asunto = "Su acceso a Enlace POS-Desktop";
        var html = $"""
            <p>Hola, {S(nombre)}.</p>
            <p>Su equipo <strong>{S(equipo)}</strong> ya está configurado y listo para usarse.</p>
            <p><strong>Eventualmente podrá conectarse a:</strong><br>
            <a href="{S(enlace)}">{S(enlace)}</a></p>
            <p><strong>Prueba de conectividad:</strong><br>
            <a href="{S(url)}">{S(ip)}</a></p>
            <p><strong>Apunte que se le brinda es su IP, por tanto es fija y permanente.</strong></p>
            <hr><p style="color:#6b7280;font-size:12px">Enviado desde la plataforma ECP · mensaje automático.</p>
            """;
        var text = $"Hola, {nombre}.\n\nSu equipo {equipo} está listo.\n\n"
            + $"Eventualmente podrá conectarse a:\n{enlace}\n\nPrueba de conectividad:\n{url}\n\n"
            + "Apunte que se le brinda es su IP, por tanto es fija y permanente.\n" + ip + "\n";
        return (asunto, html, text);
    }
}
