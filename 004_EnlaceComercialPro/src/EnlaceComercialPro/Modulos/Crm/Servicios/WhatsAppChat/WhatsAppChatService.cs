/*
 * Records the channel's webhook traffic and outgoing messages into per-company SQL tables, and
 * answers the chat screen's queries: conversations, history, reply window, opt-outs and bot
 * pauses. Every public method opens its own connection and keys chat rows by the canonical phone
 * from TelCanonico. Prospect matching compares the last 10 digits through ExprTel10Async, which
 * uses a stored TelefonoL10 column when both tables have it and otherwise normalises inline with
 * Rit. An incoming message is inserted first, then earlier unlinked rows from the same phone are
 * linked to the resolved prospect, and only after that is its text checked for an opt-out word.
 * Write paths mostly log or swallow errors, while read paths let them reach the caller, except the
 * pause lookup.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Services.Crm;
using System.Collections.Concurrent;
using System.Data;
using System.Text.Json;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;

/// <summary>
/// Servicio del Chat WhatsApp estilo WhatsApp Web: registra el flujo de la webhook,
/// entrega conversaciones, historial y envíos.
/// </summary>
public class WhatsAppChatService : IWhatsAppChatService
{
    /// <summary>
    /// Each method opens and disposes its own connection from this context, so no connection is
    /// shared between calls.
    /// </summary>
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Supplies EmpresaActual, which is used only to rank prospect matches so that the current
    /// company's prospects come first.
    /// </summary>
    private readonly ICompanyContext _company;
    /// <summary>
    /// Optional; every log call goes through ?., so a null logger just skips logging.
    /// </summary>
    private readonly ILogger<WhatsAppChatService>? _log;

    /// <summary>Expresión SQL reusable para normalizar el teléfono de una Ficha (últimos 10 dígitos).</summary>
    private const string Rit = "RIGHT(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL({0}.Telefono, ''), ' ', ''), '-', ''), '(', ''), ')', ''), '+', ''), '.', ''), '/', ''), 10)";

    /// <summary>Filtro SQL: el prospecto indicado (o su empresa convertida) está asignado a @soloDe.</summary>
    private const string FiltroVendedor = "EXISTS (SELECT 1 FROM ECRMP_Prospectos pd\n                         LEFT JOIN ECRMP_Empresas ed ON ed.IdEmpresa = pd.IdEmpresaConvertida\n                         WHERE pd.IdProspecto = {0} AND (pd.AsignadoA = @soloDe OR ed.AsignadoA = @soloDe))";

    /// <summary>Liga los mensajes previos sin prospecto del mismo teléfono.</summary>
    private const string LigarProspecto = "\n                    IF @idp IS NOT NULL\n                        UPDATE ECRMP_WhatsAppMensajes SET IdProspecto = @idp WHERE Telefono = @tel AND IdProspecto IS NULL;";

    public WhatsAppChatService(ICrmDbContext db, ICompanyContext company, ILogger<WhatsAppChatService>? log = null)
    {
        _db = db; _company = company; _log = log;
    }

    // ===================== Normalización de teléfonos =====================

    private static string Solo(string? tel) => (tel ?? "").Where(char.IsDigit).Aggregate("", (a, c) => a + c);

    /// <summary>
    /// Formato canónico: solo dígitos, sin “+”. El prefijo móvil mexicano “521” se reduce a “52”.
    /// Es lo que usamos como clave del teléfono en el chat.
    /// </summary>
    public static string TelCanonico(string? tel)
    {
        // Solo keeps only the digits, so "+52 1 (55) 1234-5678" becomes "5215512345678", which has
        // 13 digits.
        var digits = Solo(tel);
        // For that example, the "521" prefix and length 13 give "52" + "5512345678" =
        // "525512345678", so rows for the same number written with and without the mobile 1 share
        // one key.
        if (digits.Length == 13 && digits.StartsWith("521")) return "52" + digits.Substring(3); // caso conocido MX +52 1
        // Any other length or prefix is returned as digits only; null or digit-less input gives
        // "", which callers such as PausarBotAsync reject by length themselves.
        return digits;
    }

    /// <summary>Últimos 10 dígitos del teléfono (o todos, si tiene menos).</summary>
    private static string Last10(string? tel) { var d = Solo(tel); return d.Length > 10 ? d.Substring(d.Length - 10) : d; }

    /// <summary>Últimos 10 dígitos para comparación con las Fichas; null si el teléfono tiene menos de 8 dígitos.</summary>
    private static string? Last10OrNull(string? tel) { var d = Solo(tel); return d.Length < 8 ? null : Last10(d); }

    /// <summary>
    /// Sends the 10-digit key as a varchar(10) parameter rather than Dapper's default nvarchar for
    /// strings.
    /// </summary>
    private static DbString Ansi10(string v) => new DbString { Value = v, IsAnsi = true, Length = 10 };

    // ===================== Columna de teléfono normalizado =====================

    // Empresa-aware: cada BD de cada empresa tiene sus propias tablas. Cacheamos por nombre de BD.
    private static readonly ConcurrentDictionary<string, bool> _schemaReady = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Devuelve la expresión SQL del teléfono a 10 dígitos para el alias indicado: la columna ya normalizada
    /// si la BD la tiene (se cachea), o la normalización al vuelo.
    /// </summary>
    private static async Task<string> ExprTel10Async(IDbConnection c, string alias)
    {
        // The cache key is the database name because each company has its own database, and one
        // may have the TelefonoL10 columns while another lacks them; a null name maps to "".
        var dbName = c.Database ?? "";
        // Only a positive result is cached, so a database without the columns is checked again on
        // every call and is picked up once it gains them.
        if (_schemaReady.TryGetValue(dbName, out var ready) && ready)
            return alias + ".TelefonoL10";

        // COL_LENGTH returns NULL for a missing column; both tables must have it because callers
        // build the expression for both the p and e aliases.
        var n = await c.ExecuteScalarAsync<int>(@"SELECT CASE WHEN COL_LENGTH('dbo.ECRMP_Prospectos','TelefonoL10') IS NOT NULL
            AND COL_LENGTH('dbo.ECRMP_Empresas','TelefonoL10') IS NOT NULL THEN 1 ELSE 0 END");
        if (n == 1)
        {
            _schemaReady[dbName] = true;
            return alias + ".TelefonoL10";
        }
        // Falls back to Rit with {0} replaced by the alias, e.g. "p", which strips spaces, dashes,
        // parentheses, plus signs, dots and slashes from p.Telefono and keeps the rightmost 10
        // characters.
        return string.Format(Rit, alias);
    }

    /// <summary>Busca el prospecto cuyo teléfono (o el de su empresa) coincide en los últimos 10 dígitos.</summary>
    private async Task<int?> ResolverIdProspecto(IDbConnection c, string telefono)
    {
        // Any failure, including a SQL error, yields null, so a lookup problem only leaves the
        // message unlinked and never stops the insert.
        try
        {
            // Numbers with fewer than 8 digits are never matched; "+52 55 1234 5678" gives the key
            // "5512345678".
            var l10 = Last10OrNull(telefono);
            if (l10 == null) return null;
            var telP = await ExprTel10Async(c, "p");
            var telE = await ExprTel10Async(c, "e");
            // A blank company becomes null, so p.Empresa = @emp never holds and all candidates
            // rank equally.
            var emp = string.IsNullOrWhiteSpace(_company.EmpresaActual) ? null : _company.EmpresaActual;
            // A match on the prospect's own phone or on its converted company's phone both count.
            // Current-company prospects sort first (0 against @global = 1), then the highest
            // IdProspecto, and TOP 1 keeps one; no match gives null.
            return await c.ExecuteScalarAsync<int?>($@"SELECT TOP 1 p.IdProspecto FROM ECRMP_Prospectos p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresaConvertida
                WHERE ({telP} = @l10 OR {telE} = @l10)
                ORDER BY CASE WHEN p.Empresa = @emp THEN 0 ELSE @global END, p.IdProspecto DESC",
                new { l10 = Ansi10(l10), emp, global = 1 });
        }
        catch
        {
            return null;
        }
    }

    // ===================== Baja (opt-out) =====================

    private static readonly HashSet<string> PalabrasBaja = new(StringComparer.OrdinalIgnoreCase)
    {
        "BAJA","STOP","CANCELAR","DARME DE BAJA","NO ME ESCRIBAN","NO MOLESTAR","UNSUBSCRIBE","ALTO","BORRARME"
    };

    /// <summary>
    /// Only a whole-message match counts: "Stop." or "no me escriban" qualify, but "stop please"
    /// does not.
    /// </summary>
    private static bool EsSolicitudBaja(string? texto)
    {
        if (string.IsNullOrWhiteSpace(texto)) return false;
        // ToUpperInvariant runs first so that "á" becomes "Á", which the replacements then turn
        // into "A"; "Dárme de baja" ends up as "DARME DE BAJA".
        var u = texto.Trim().ToUpperInvariant()
            .Replace("Á", "A").Replace("É", "E").Replace("Í", "I").Replace("Ó", "O").Replace("Ú", "U");
        // Drops every character outside A-Z, digits and whitespace, including Ñ or Ü left after
        // the replacements, then trims again.
        u = Regex.Replace(u, @"[^A-Z0-9\s]", "").Trim();
        // Collapses runs of whitespace so that "DARME   DE BAJA" still matches the phrase.
        u = Regex.Replace(u, @"\s+", " ");
        return PalabrasBaja.Contains(u);
    }

    // ===================== Escritura desde webhook / saliente =====================

    /// <summary>Procesa el payload de la webhook y guarda los mensajes, vinculando prospectos.</summary>
    /// <remarks>
    /// Registra estados de plantillas, estados de entrega y mensajes entrantes. NO envía por WhatsApp;
    /// un cliente que escribe una palabra de baja queda registrado en <c>ECRMP_WhatsAppOptOut</c>.
    /// Los mensajes repetidos (mismo id) se ignoran.
    /// </remarks>
    public async Task RegistrarDesdeWebhookAsync(JsonElement root)
    {
        // An exception aborts the rest of the payload and is only logged, so messages after the
        // failing one in the same call are not stored.
        try
        {
            // Expects entry[] containing changes[], each with a value object and an optional
            // field; any other shape is skipped silently.
            if (!root.TryGetProperty("entry", out var entries) || entries.ValueKind != JsonValueKind.Array)
                return;

            // A single connection serves every entry and change in the payload.
            using var c = _db.OpenConnection();
            foreach (var entry in entries.EnumerateArray())
            {
                if (!entry.TryGetProperty("changes", out var changes) || changes.ValueKind != JsonValueKind.Array)
                    continue;

                foreach (var change in changes.EnumerateArray())
                {
                    if (!change.TryGetProperty("value", out var value))
                        continue;

                    // A template status change only updates the template table and then skips the
                    // contacts, statuses and messages handling for that change.
                    if (change.TryGetProperty("field", out var field) && field.GetString() == "message_template_status_update")
                    {
                        var evento = value.TryGetProperty("event", out var ev) ? (ev.GetString() ?? "").ToUpperInvariant() : "";
                        var plantilla = value.TryGetProperty("message_template_name", out var pn) ? pn.GetString() ?? "" : "";
                        var idioma = value.TryGetProperty("message_template_language", out var pl) ? pl.GetString() ?? "" : "";
                        var motivo = value.TryGetProperty("reason", out var rs) ? rs.GetString() ?? "" : "";
                        // PENDING_DELETION is stored as DELETED.
                        if (evento == "PENDING_DELETION")
                            evento = "DELETED";
                        // Events longer than 30 characters, or with no template name or language,
                        // are dropped; a template missing from the table simply updates zero rows.
                        if (evento.Length == 0 || evento.Length > 30 || plantilla.Length == 0 || idioma.Length == 0)
                            continue;

                        // Matches on both name and language, so each language variant of a
                        // template keeps its own status.
                        await c.ExecuteAsync(@"UPDATE ECRMP_WhatsAppPlantillas SET Estado = @e, MotivoRechazo = @m, FechaEstado = GETDATE()
                            WHERE Nombre = @n AND Idioma = @l",
                            new { e = evento, m = motivo, n = plantilla, l = idioma });
                        continue;
                    }

                    // Maps each contact's wa_id to its profile name so that incoming messages can
                    // carry the display name; the map is rebuilt for every change.
                    var contactos = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    if (value.TryGetProperty("contacts", out var contactsEl) && contactsEl.ValueKind == JsonValueKind.Array)
                    {
                        foreach (var cn in contactsEl.EnumerateArray())
                        {
                            var waIdContacto = cn.TryGetProperty("wa_id", out var wi) ? wi.GetString() ?? "" : "";
                            var cname = cn.TryGetProperty("profile", out var pf) && pf.TryGetProperty("name", out var pfn)
                                ? pfn.GetString() ?? "" : "";
                            if (waIdContacto.Length > 0)
                                contactos[waIdContacto] = cname;
                        }
                    }

                    // Statuses are applied by WaId, so an unknown id updates nothing; a later
                    // status in the same array overwrites an earlier one.
                    if (value.TryGetProperty("statuses", out var statuses) && statuses.ValueKind == JsonValueKind.Array)
                    {
                        foreach (var st in statuses.EnumerateArray())
                        {
                            var id = st.TryGetProperty("id", out var sid) ? sid.GetString() ?? "" : "";
                            var estado = st.TryGetProperty("status", out var sst) ? sst.GetString() ?? "" : "";
                            if (id.Length == 0 || estado.Length == 0) continue;
                            await c.ExecuteAsync("UPDATE ECRMP_WhatsAppMensajes SET Estado = @e WHERE WaId = @id",
                                new { e = estado, id });
                        }
                    }

                    if (!value.TryGetProperty("messages", out var arr) || arr.ValueKind != JsonValueKind.Array)
                        continue;

                    // Each message is resolved to a prospect before its insert, using the raw
                    // sender number.
                    foreach (var m in arr.EnumerateArray())
                    {
                        var from = m.TryGetProperty("from", out var fr) ? fr.GetString() ?? "" : "";
                        if (from.Length == 0) continue;

                        var waId = m.TryGetProperty("id", out var idEl) ? idEl.GetString() ?? "" : "";
                        // A missing type defaults to "text".
                        var tipo = m.TryGetProperty("type", out var ty) ? ty.GetString() ?? "text" : "text";
                        var texto = TextoDe(m, tipo);
                        // Looks up the raw from value against the wa_id keys, ignoring case; with
                        // no entry the name stays empty and is stored as null.
                        var contacto = contactos.TryGetValue(from, out var nombre) ? nombre : "";
                        var idp = await ResolverIdProspecto(c, from);

                        try
                        {
                            // 'I' marks the row as incoming. LigarProspecto then sets IdProspecto
                            // on earlier rows of the same canonical phone that had none, but only
                            // when a prospect was found.
                            await c.ExecuteAsync(@"INSERT INTO ECRMP_WhatsAppMensajes (Telefono,Nombre,Direccion,Tipo,Texto,WaId,IdProspecto)
                                VALUES (@tel,@contacto,'I',@tipo,@texto,@waId,@idp);" + LigarProspecto,
                                new
                                {
                                    tel = TelCanonico(from),
                                    contacto = string.IsNullOrWhiteSpace(contacto) ? null : contacto,
                                    tipo,
                                    texto,
                                    waId = string.IsNullOrWhiteSpace(waId) ? null : waId,
                                    idp
                                });
                        }
                        catch (SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
                        {
                            // 2627 and 2601 are SQL Server's duplicate-key errors. A duplicate
                            // skips its opt-out check as well, so a repeated stop message is not
                            // handled twice.
                            _log?.LogDebug("Mensaje de WhatsApp duplicado; se ignora.");
                            continue;
                        }

                        // The opt-out check runs only after a successful insert.
                        if (EsSolicitudBaja(texto))
                        {
                            // Nothing is inserted if these last 10 digits already have an opt-out
                            // with Revertido = 0. IdProspecto comes from the newest linked message
                            // of that number, possibly the row just inserted. Telefono is stored
                            // as plain digits rather than in canonical form, so lookups rely on
                            // RIGHT(Telefono,10).
                            await c.ExecuteAsync(@"IF NOT EXISTS(SELECT 1 FROM ECRMP_WhatsAppOptOut WHERE RIGHT(Telefono,10) = @l10 AND Revertido = 0)
                                INSERT INTO ECRMP_WhatsAppOptOut (Telefono, IdProspecto, MotivoTag, Origen)
                                VALUES (@tel,
                                    (SELECT TOP (1) IdProspecto FROM ECRMP_WhatsAppMensajes
                                     WHERE RIGHT(Telefono,10) = @l10 AND IdProspecto IS NOT NULL ORDER BY FechaRegistro DESC),
                                    @mot, 'cliente_baja');",
                                new { tel = Solo(from), l10 = Last10(from), mot = (texto ?? "").Trim() });
                        }
                    }
                }
            }
        }
        catch (Exception ex) { _log?.LogWarning(ex, "Error al registrar mensaje de WhatsApp BD {Db}.", _db.DatabaseName); }
    }

    /// <summary>Registra un mensaje saliente (el envío real lo hace el canal).</summary>
    public async Task RegistrarSalienteAsync(string telefono, string tipo, string? texto, string? waId)
    {
        // A blank phone returns without touching the database.
        if (string.IsNullOrWhiteSpace(telefono)) return;
        try
        {
            // Any error, including a failed connection, is logged and swallowed, so the caller
            // never sees a failure from recording.
            using var c = _db.OpenConnection();
            var idp = await ResolverIdProspecto(c, telefono);
            // 'S' marks the row as outgoing; unlike incoming messages, earlier unlinked rows are
            // not backfilled here.
            await c.ExecuteAsync(@"INSERT INTO ECRMP_WhatsAppMensajes (Telefono,Direccion,Tipo,Texto,WaId,IdProspecto)
                VALUES (@tel,'S',@tipo,@texto,@waId,@idp)",
                new { tel = TelCanonico(telefono), tipo, texto, waId = string.IsNullOrWhiteSpace(waId) ? null : waId, idp });
        }
        catch (Exception ex) { _log?.LogWarning(ex, "Error al registrar mensaje saliente."); }
    }

    // ===================== Lectura =====================

    /// <summary>Conversaciones agrupadas por teléfono, las más recientes primero.</summary>
    /// <remarks>
    /// Con <paramref name="soloDe"/> solo se listan los mensajes ligados a prospectos (o empresas) asignados a ese vendedor.
    /// </remarks>
    public async Task<IEnumerable<WaConversacion>> ListarConversacionesAsync(string? soloDe, int limite = 200)
    {
        // Values outside 1..500 fall back to 200, so both 0 and 1000 become 200.
        if (limite <= 0 || limite > 500) limite = 200;
        using var c = _db.OpenConnection();
        // Groups rows by canonical phone. Nombre and IdProspecto are MAX over the group, so with
        // several values the largest is shown. With @soloDe set, rows without a prospect fail the
        // EXISTS filter and are neither listed nor counted.
        return await c.QueryAsync<WaConversacion>(
            "SELECT TOP (@lim) w.Telefono, MAX(w.FechaRegistro) AS FechaUltimo, COUNT(*) AS TotalMensajes, MAX(w.Nombre) AS Nombre,\n" +
            "       MAX(w.IdProspecto) AS IdProspecto " +
            "FROM dbo.ECRMP_WhatsAppMensajes w\n" +
            "WHERE (@soloDe IS NULL OR " + string.Format(FiltroVendedor, "w.IdProspecto") + ")\n" +
            "GROUP BY w.Telefono ORDER BY FechaUltimo DESC;",
            new { lim = limite, soloDe });
    }

    /// <summary>
    /// ¿Este teléfono lo puede ver/atender este vendedor?.<br/>
    /// — <paramref name="soloDe"/> NULL → abierto.<br/>
    /// — Si el chat ya está ligado a un prospecto, pasa si ese prospecto (o su empresa) es del vendedor.<br/>
    /// — Sin prospecto ligado, pasa si algún prospecto del vendedor tiene ese teléfono.
    /// </summary>
    public async Task<bool> PuedeSobreTelefonoAsync(string telefono, string? soloDe)
    {
        // Only null means unrestricted; an empty string is treated as a real salesperson filter.
        if (soloDe == null) return true;
        if (string.IsNullOrWhiteSpace(telefono)) return false;
        using var c = _db.OpenConnection();
        // Takes the prospect of the newest linked message, so a chat relinked to another prospect
        // follows the latest link.
        var linked = await c.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 IdProspecto FROM ECRMP_WhatsAppMensajes\n" +
            "  WHERE Telefono = @t AND IdProspecto IS NOT NULL\n" +
            "  ORDER BY FechaRegistro DESC",
            new { t = TelCanonico(telefono) });
        // When a link exists, the answer depends only on that prospect; phone matches with the
        // salesperson's other prospects are not consulted.
        if (linked.HasValue)
            return await c.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN " + string.Format(FiltroVendedor, "@idp") + " THEN 1 ELSE 0 END",
                new { idp = linked.Value, soloDe }) == 1;

        // Same threshold as ResolverIdProspecto: fewer than 8 digits denies access.
        var l10 = Last10OrNull(telefono);
        if (l10 == null) return false;
        var telP = await ExprTel10Async(c, "p");
        // Only the prospect's own phone is matched here; the company is joined solely to check its
        // assignment.
        return await c.ExecuteScalarAsync<int>(
            """
            SELECT CASE WHEN EXISTS (SELECT 1 FROM ECRMP_Prospectos p
            LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresaConvertida
            WHERE 
            """ + telP + """
             = @l10
              AND (p.AsignadoA = @soloDe OR e.AsignadoA = @soloDe)) THEN 1 ELSE 0 END
            """,
            new { l10 = Ansi10(l10), soloDe }) == 1;
    }

    /// <summary>
    /// Historial de un teléfono (los últimos <paramref name="limite"/> mensajes, en orden cronológico);
    /// marca como leídos los entrantes.
    /// </summary>
    public async Task<IEnumerable<WaMensaje>> HistorialAsync(string telefono, int limite = 300)
    {
        // A blank phone returns an empty list without marking anything as read.
        if (string.IsNullOrWhiteSpace(telefono)) return Enumerable.Empty<WaMensaje>();
        using var c = _db.OpenConnection();
        // Marking runs before the read, so the returned incoming rows already show Leido = 1, and
        // it happens even when limite is 0.
        await c.ExecuteAsync(
            "UPDATE ECRMP_WhatsAppMensajes SET Leido = 1 WHERE Telefono = @t AND Direccion = 'I' AND Leido = 0",
            new { t = TelCanonico(telefono) });
        // The inner query takes the newest @lim rows and the outer query reverses them; with 500
        // rows and limite 300, rows 201–500 are returned oldest first.
        return await c.QueryAsync<WaMensaje>("""
            SELECT * FROM (
                SELECT TOP (@lim) * FROM ECRMP_WhatsAppMensajes WHERE Telefono = @t ORDER BY FechaRegistro DESC
            ) x ORDER BY FechaRegistro ASC
            """, new { t = TelCanonico(telefono), lim = limite });
    }

    /// <summary>
    /// Only incoming messages reopen the window, and a phone with no incoming message returns
    /// false.
    /// </summary>
    public async Task<bool> VentanaAbiertaAsync(string telefono)
    {
        if (string.IsNullOrWhiteSpace(telefono)) return false;
        using var c = _db.OpenConnection();
        var ult = await c.ExecuteScalarAsync<DateTime?>(
            "SELECT MAX(FechaRegistro) FROM ECRMP_WhatsAppMensajes WHERE Telefono=@t AND Direccion='I'",
            new { t = TelCanonico(telefono) });
        // The age is measured against the application's local clock; a message 23.5 hours old is
        // open, and one 24 hours old is closed.
        return ult.HasValue && (DateTime.Now - ult.Value).TotalHours < 24;
    }

    // ===================== Opt-out =====================

    /// <summary>Registra una baja del teléfono (si no tiene ya una activa). Los errores se ignoran.</summary>
    public async Task RegistrarOptOutAsync(string telefono, int? idProspecto, string? motivo, string? origen)
    {
        // A blank phone is ignored.
        if (string.IsNullOrWhiteSpace(telefono)) return;
        try
        {
            using var c = _db.OpenConnection();
            // An active opt-out on the same last 10 digits blocks a duplicate, but a reverted one
            // does not. Origen defaults to "cliente_baja", and the empty catch swallows any error.
            await c.ExecuteAsync(@"IF NOT EXISTS(SELECT 1 FROM ECRMP_WhatsAppOptOut WHERE RIGHT(Telefono,10) = @l10 AND Revertido = 0)
                INSERT INTO ECRMP_WhatsAppOptOut (Telefono, IdProspecto, MotivoTag, Origen)
                VALUES (@tel, @idp, @mot, @org);",
                new
                {
                    tel = Solo(telefono),
                    l10 = Last10(telefono),
                    idp = idProspecto,
                    mot = motivo,
                    org = string.IsNullOrWhiteSpace(origen) ? "cliente_baja" : origen
                });
        }
        catch
        {
        }
    }

    public async Task<bool> EstaOptOutAsync(string telefono)
    {
        if (string.IsNullOrWhiteSpace(telefono)) return false;
        using var c = _db.OpenConnection();
        // Matching on the last 10 digits means "+52 55 1234 5678" and "5512345678" see the same
        // opt-out. Unlike the writer, this method lets errors reach the caller.
        return await c.ExecuteScalarAsync<int>(@"SELECT CASE WHEN EXISTS(SELECT 1 FROM ECRMP_WhatsAppOptOut
                WHERE RIGHT(Telefono,10) = @l10 AND Revertido = 0) THEN 1 ELSE 0 END",
            new { l10 = Last10(telefono) }) == 1;
    }

    // ===================== Pausa del bot =====================

    public async Task PausarBotAsync(string telefono, TimeSpan duracion, string? por)
    {
        // Pause rows are keyed by canonical phone; anything under 10 digits, including "", is
        // ignored.
        var tel = TelCanonico(telefono);
        if (tel.Length < 10) return;
        try
        {
            using var c = _db.OpenConnection();
            // MERGE keeps one row per phone, and a new pause replaces the end time instead of
            // extending it. Minutes are Math.Max(1, TotalMinutes) truncated to int, so 90 seconds
            // gives 1 and a zero or negative span also gives 1. PausadoPor is cut to 100
            // characters, and a blank value is stored as null.
            await c.ExecuteAsync(@"MERGE ECRMP_WhatsAppBotPausado AS t
                USING (SELECT @tel AS Telefono) AS s ON t.Telefono = s.Telefono
                WHEN MATCHED THEN UPDATE SET PausadoHasta = DATEADD(MINUTE, @min, GETDATE()), PausadoEl = GETDATE(), PausadoPor = @por
                WHEN NOT MATCHED THEN INSERT (Telefono, PausadoHasta, PausadoPor)
                    VALUES (@tel, DATEADD(MINUTE, @min, GETDATE()), @por);",
                new
                {
                    tel,
                    min = (int)Math.Max(1, duracion.TotalMinutes),
                    por = string.IsNullOrWhiteSpace(por) ? null : por.Length > 100 ? por.Substring(0, 100) : por
                });
        }
        catch (Exception ex) { _log?.LogWarning(ex, "Error al pausar el bot de WhatsApp."); }
    }

    public async Task<DateTime?> BotPausadoHastaAsync(string telefono)
    {
        var tel = TelCanonico(telefono);
        if (tel.Length < 10) return null;
        try
        {
            using var c = _db.OpenConnection();
            // Returns a value only while the end time is still ahead of the database clock; an
            // expired row stays in the table but reads as null, as does any error.
            return await c.ExecuteScalarAsync<DateTime?>(
                "SELECT PausadoHasta FROM ECRMP_WhatsAppBotPausado WHERE Telefono = @tel AND PausadoHasta > GETDATE()",
                new { tel });
        }
        catch
        {
            return null;
        }
    }

    public async Task ReanudarBotAsync(string telefono)
    {
        var tel = TelCanonico(telefono);
        if (tel.Length < 10) return;
        using var c = _db.OpenConnection();
        // Deletes the row, so the bot resumes at once; unlike pausing, errors here reach the
        // caller.
        await c.ExecuteAsync("DELETE FROM ECRMP_WhatsAppBotPausado WHERE Telefono = @tel", new { tel });
    }

    // ===================== Texto de un mensaje entrante =====================

    private static string TextoDe(JsonElement m, string? tipo)
    {
        // Any exception while reading the JSON falls back to the bracketed type, such as "[text]".
        try
        {
            switch (tipo)
            {
                // A text message without a body yields "", which never counts as an opt-out word.
                case "text":
                    return m.TryGetProperty("text", out var t) && t.TryGetProperty("body", out var body)
                        ? body.GetString() ?? "" : "";
                case "button":
                    // A button message without text yields the placeholder "[botón]".
                    return m.TryGetProperty("button", out var bt) && bt.TryGetProperty("text", out var btt)
                        ? btt.GetString() ?? "" : "[botón]";
                case "interactive":
                    if (m.TryGetProperty("interactive", out var it))
                    {
                        // A button reply title takes precedence over a list reply title; with
                        // neither, the result is "[interactivo]".
                        if (it.TryGetProperty("button_reply", out var br) && br.TryGetProperty("title", out var brt))
                            return brt.GetString() ?? "[respuesta]";
                        if (it.TryGetProperty("list_reply", out var lr) && lr.TryGetProperty("title", out var lrt))
                            return lrt.GetString() ?? "[opción]";
                    }
                    return "[interactivo]";
                case "image":
                    return TextoConPie(m, "image", "[imagen]");
                case "audio":
                    return "[audio]";
                case "video":
                    return TextoConPie(m, "video", "[video]");
                case "document":
                    return TextoConPie(m, "document", "[documento]");
                case "location":
                    return "[ubicación]";
                case "sticker":
                    return "[sticker]";
            }
            // Unlisted types become their name in brackets, so "reaction" gives "[reaction]" and a
            // null type gives "[]".
            return "[" + tipo + "]";
        }
        catch
        {
            return "[" + tipo + "]";
        }
    }

    private static string TextoConPie(JsonElement m, string key, string fallback)
    {
        if (!m.TryGetProperty(key, out var media) || !media.TryGetProperty("caption", out var caption))
            return fallback;
        // The caption goes before the placeholder, so "Factura" gives "Factura [documento]"; a
        // null caption leaves only the placeholder after Trim.
        return (caption.GetString() + " " + fallback).Trim();
    }
}
