/*
 * Stateless rules for remote-desktop support sessions. They check and encode session ids, build
 * the socket address and the agent's command line, parse the agent's space-separated reply lines,
 * work out the technician's IP, and decide who may close or view a session. A typical path runs
 * through Senal or ComandoAgente to give the agent its address and token. SidDeAgente or
 * LeerPayload then takes the session id from its reply, and PuedeCerrar or PuedeVerSinDueno apply
 * when someone acts on that session. Nothing is kept between calls.
 */
using System.Net;
using System.Text;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del escritorio remoto. No guardan estado y no tocan Sql, Request, Response ni
/// WebSockets. Cubren esto:
/// - validar el sid y codificar en base64url;
/// - elegir el esquema del socket y armar la señal y la línea de comando del agente;
/// - leer los mensajes del agente;
/// - decidir quién puede cerrar o ver una sesión.
/// Todo lo que necesitan se recibe explícitamente.
/// </summary>
public static class ReglasEscritorioRemoto
{
    /// <summary>El cliente no aceptó el consentimiento: se le muestra el diálogo y se aborta (no es un error).</summary>
    public const string ErrConsentimiento = "consentimiento_requerido";

    // Mensajes de respuesta — son contrato JSON, así que se cambian llevándose al cliente.
    public const string MsgConsentimiento  = "Debes confirmar que el cliente autorizó esta sesión de soporte.";
    public const string MsgOtroTecnico     = "Esa sesión es de otro técnico.";
    public const string MsgSoloSupervision = "Solo supervisión puede ver la auditoría de sesiones de soporte.";
    public const string MsgEquipoDesconectado = "Ese equipo no está conectado en este momento.";
    public const string MsgTokenInvalido   = "Token de sesión inválido o expirado. Vuelve a abrir el módulo.";
    public const string MsgNoEsAgente      = "Token de sesión inválido (no es un token de agente).";
    public const string MsgSesionTerminada = "Esa sesión de soporte ya terminó. Pide al técnico que abra una nueva.";
    public const string MsgSinAgente       = "El agente base no está disponible en el servidor. Contacte al administrador.";

    /// <summary>Roles que cuentan como supervisión (ven y admiten todas las sesiones de la empresa).</summary>
    public static readonly string[] RolesSupervision  = ["Administrador", "Admin", "SuperAdmin", "Supervisor", "SupervisorBodega"];
    /// <summary>
    /// Supervisor and SupervisorBodega appear only in RolesSupervision, so a check against this
    /// array refuses them.
    /// </summary>
    public static readonly string[] RolesAdmin        = ["Administrador", "SuperAdmin", "Admin"];

    /// <summary>Dirección local del socket del escritorio remoto.</summary>
    public const string SenalLocal = "ws://127.0.0.1:7279/escritorio-remoto/ws";

    /// <summary>Tamaño máximo de sesiones activas.</summary>
    public const int MaxSalas = 500;

    /// <summary>Un sid válido tiene exactamente 32 caracteres. Cada uno es letra, dígito, '-' o '_'
    /// (alfabeto base64url).</summary>
    public static bool SidValido(string? sid)
    {
        // Null, or any length other than 32, fails before any character is scanned.
        if (sid is null || sid.Length != 32) return false;
        foreach (var c in sid)
            if (!(char.IsAsciiLetterOrDigit(c) || c == '-' || c == '_')) return false;
        return true;
    }

    /// <summary>
    /// Standard Base64 with the '=' padding dropped and '+' and '/' swapped for '-' and '_'.
    /// Example: 24 bytes give exactly 32 characters with no padding, which is the shape SidValido
    /// accepts.
    /// </summary>
    public static string Base64Url(byte[] b)
        => Convert.ToBase64String(b).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    /// <summary>
    /// Null stays null, text of up to max characters comes back unchanged, and longer text is cut
    /// to its first max characters. max must not be negative, or the range slice throws.
    /// </summary>
    public static string? Corta(string? s, int max)
        => s == null ? null : (s.Length <= max ? s : s[..max]);

    /// <summary>Días de retención del histórico, acotados a 1–30.</summary>
    public static int Dias(int dias) => Math.Clamp(dias, 1, 30);

    /// <summary>
    /// Esquema del socket con que el front habla al servidor del agente: wss con TLS, ws sin él.
    /// </summary>
    public static string EsquemaWs(string? scheme)
        => string.Equals(scheme, "https", StringComparison.OrdinalIgnoreCase) ? "wss" : "ws";

    /// <summary>Dirección del socket del escritorio remoto en el servidor indicado.</summary>
    public static string Senal(string scheme, string host)
        => $"{EsquemaWs(scheme)}://{host}/escritorio-remoto/ws";

    /// <summary>
    /// Línea de comando del agente: la señal entre comillas y, detrás, el token del agente.
    /// </summary>
    public static string ComandoAgente(string scheme, string host, string agentToken)
        => $@"""{Senal(scheme, host)}"" {agentToken}";

    /// <summary>Corta el relé de <paramref name="signal"/> marcando la sesión <paramref name="token"/>.</summary>
    public static byte[] Trailer(string signal, string token)
        => Encoding.UTF8.GetBytes($"{signal} {{\"ok\":false,\"error\":\"stopped\",\"sid\":\"{token}\"}}");

    /// <summary>
    /// sid del ok de conexión del agente, o null si no lo hay.
    /// </summary>
    public static string? SidDeAgente(string payload)
    {
        // Splitting on single spaces means the line must have exactly three pieces: a prefix
        // starting with RSP:, the sid, and a JSON piece with no spaces inside. Example: RSP:x abc
        // {"ok":true} gives "abc", while the same line with {"ok": true} splits into four pieces
        // and gives null.
        var p = payload.Split(' ');
        if (p.Length != 3)                                        return null;
        if (!p[0].StartsWith("RSP:"))                             return null;
        if (!p[2].Contains("\"ok\":true", StringComparison.Ordinal)) return null;
        // The sid is returned without checking its form; SidValido is a separate call.
        return p[1];
    }

    /// <summary>
    /// IP contra la que se registran el alta y la baja. Si el peer es el frente de Cloudflare, se usa
    /// CF-Connecting-IP. En cualquier otro caso, o si esa cabecera viene vacía, se usa la IP del peer.
    /// </summary>
    public static string IpTecnico(IPAddress? peer, string? cfConnectingIp)
    {
        // CF-Connecting-IP is read only when the peer address falls in Cloudflare's front ranges.
        // From any other peer the header is ignored.
        var host = peer != null && CloudflareIpRanges.EsFrenteCloudflare(peer)
            ? (cfConnectingIp ?? "").Trim()
            : peer?.ToString() ?? "";
        // A Cloudflare peer with a missing or blank header falls back to the peer address, and a
        // null peer ends as empty text.
        if (host.Length == 0) host = peer?.ToString() ?? "";
        return host.Trim();
    }

    /// <summary>
    /// Solo puede cerrar el técnico que la inició o un administrador (la sesión de soporte no es de cualquiera):
    /// util_remoto_sesiones.tecnico_usuario vs quien la pide.
    /// </summary>
    public static bool PuedeCerrar(string? dueno, string yo, bool esAdmin)
        => dueno is null || esAdmin || string.Equals(dueno, yo, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Cierre según la bitácora. Sigue el mismo patrón que PuedeCerrar: puede cerrar un administrador,
    /// cualquiera si la sesión no tiene técnico, y si no, solo el técnico de la sesión.
    /// </summary>
    public static bool PuedeCerrarSegunBitacora(string? tecnico, string yo, bool esAdmin)
        => esAdmin || tecnico is null || string.Equals(tecnico, yo, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Stops at the first role for which esRol is true. An empty roles array gives false without
    /// calling esRol.
    /// </summary>
    public static bool TieneAlguno(Func<string, bool> esRol, string[] roles)
    {
        foreach (var r in roles) if (esRol(r)) return true;
        return false;
    }

    /// <summary>Devuelve (sid, mensaje) de la línea «RSP:… sid mensaje», o null si el mensaje no sirve.</summary>
    public static (string sid, string mid)? LeerPayload(string payload)
    {
        // Same three-piece check as SidDeAgente, but the whole JSON piece is also returned as the
        // second item.
        var p = payload.Split(' ');
        if (p.Length != 3)                return null;
        if (!p[0].StartsWith("RSP:"))     return null;
        if (!p[2].Contains("\"ok\":true", StringComparison.Ordinal)) return null;
        // LeerPayload also rejects a JSON piece that contains this marker text, which SidDeAgente
        // does not check, so the two parsers can disagree on the same line.
        if (p[2].Contains("Q-Q- wss:"))   return null;
        return (p[1], p[2]);
    }

    /// <summary>
    /// ¿El Origin pertenece a otro host? Un Origin vacío o que no se puede leer no cuenta como ajeno.
    /// </summary>
    public static bool OrigenAjeno(string? origin, string host)
    {
        // A missing or unparseable Origin returns false, so only a readable Origin naming another
        // host counts as foreign.
        if (string.IsNullOrEmpty(origin)) return false;
        if (!Uri.TryCreate(origin, UriKind.Absolute, out var o)) return false;
        return !string.Equals(o.Authority, host, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Si no es admin, necesita el permiso DetalleVenta. Admin lo ve todo.
    /// </summary>
    public static bool PuedeVerSinDueno(bool esAdmin, string? permisos)
    {
        // Admins pass without permisos being read.
        if (esAdmin) return true;
        // Null permisos becomes empty text. Each comma entry is trimmed and matched
        // case-insensitively, so " detalleventa " counts.
        var lista = (permisos ?? "").Split(',');
        return lista.Any(p => p.Trim().Equals("DetalleVenta", StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>Nombre de máquina ya recortado. Si queda vacío o pasa de 128 caracteres, devuelve null.</summary>
    public static string? MaquinaRegistro(string? machine)
    {
        // Trimmed text of 1 to 128 characters is returned. Longer text is rejected as null rather
        // than cut.
        var m = (machine ?? "").Trim();
        return m.Length == 0 || m.Length > 128 ? null : m;
    }

    /// <summary>Devuelve el nombre recortado. Si no hay nombre, usa el del equipo. El resultado se corta a
    /// 128 caracteres.</summary>
    public static string? NombreRegistro(string? name, string? maquina)
    {
        var n = (name ?? "").Trim();
        // When the name is blank, the machine name is used as given, without trimming.
        if (n.Length == 0) n = maquina ?? "";
        // The result is cut to 128 characters and is never null. It is empty text when the name is
        // blank and maquina is null.
        return n.Substring(0, Math.Min(128, n.Length));
    }

    /// <summary>Rol del visor (token r=evento): el que opera el equipo desde el navegador.</summary>
    public const string Operator = "evento";

    /// <summary>
    /// Sala (sid) y rol de un token del relé, «k=rd-remote;sid=…;r=…». Otro tipo de token, o uno sin
    /// sid o sin rol, da null.
    /// </summary>
    public static (string room, string role)? LeerSalaYRol(string payload)
    {
        string? k = null, sid = null, r = null;
        foreach (var campo in (payload ?? "").Split(';'))
        {
            var i = campo.IndexOf('=');
            if (i <= 0) continue;
            var v = campo[(i + 1)..];
            switch (campo[..i])
            {
                case "k": k = v; break;
                case "sid": sid = v; break;
                case "r": r = v; break;
            }
        }
        if (k != "rd-remote" || string.IsNullOrEmpty(sid) || string.IsNullOrEmpty(r)) return null;
        return (sid, r);
    }

    /// <summary>El Origin es del mismo host, o no viene (cliente que no es navegador).</summary>
    public static bool OrigenPermitido(string? origin, string host) => !OrigenAjeno(origin, host);

    /// <summary>Usuario de la sesión web que generó el código de la sala, o null si no hay dueño vigente.</summary>
    public static string? ExportadorDeSala(string? room)
        => EnlaceComercialPro.Services.EscritorioRemoto.RoomRegistry.DuenoDe(room ?? "");

    public static bool TieneAlgunRol(Func<string, bool> esRol, string[] roles) => TieneAlguno(esRol, roles);

    /// <summary>Una sala sin dueño la opera sólo un administrador identificado (usr_id).</summary>
    public static bool PuedeOperar(bool esAdmin, string? usrId)
        => esAdmin && !string.IsNullOrWhiteSpace(usrId);

    /// <summary>
    /// La captura de la sesión exportada viene del propio equipo del servidor: peer de loopback y sin
    /// cabeceras de un proxy o túnel delante.
    /// </summary>
    public static bool PeticionDeCapturaPermitida(Microsoft.AspNetCore.Http.HttpContext ctx)
    {
        var ip = ctx.Connection.RemoteIpAddress;
        if (ip is null || !IPAddress.IsLoopback(ip)) return false;
        return !ReglasAccesoRemoto.EncabezadosProxy.Any(ctx.Request.Headers.ContainsKey);
    }

    /// <summary>Rol de la captura hacia el exportador: el visor si lo pide, si no el agente (r=tecnico).</summary>
    public static string RolDeCaptura(string? pedido, string exportador)
        => string.Equals(pedido, Operator, StringComparison.OrdinalIgnoreCase) ? Operator : "tecnico";
}
