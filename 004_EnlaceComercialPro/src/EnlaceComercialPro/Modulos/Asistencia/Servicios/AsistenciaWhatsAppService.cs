/*
 * Turns an employee's WhatsApp message into a reply with a personal link, and sends staff notices.
 * TryAsync and the public TryRelayAsync both lead to the private TryRelayAsync. It parses the
 * intent, then searches the staff databases until one has the feature enabled and knows the phone.
 * That database's connection creates a schedule or clock-in token, and the link is built from a
 * base URL. EnviarTextoAsync and EnviarEnlaceAsync use the relay when it reports being in use and
 * the WhatsApp AI service otherwise, each gated on the company's AsistenciaWhatsApp setting being
 * "1".
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Asistencia por WhatsApp: identifica al empleado por su teléfono y le responde con el
/// enlace a su horario o al fichaje. Los avisos salen por el relay si está en uso y, si no,
/// por el servicio IA de WhatsApp de la compañía.
/// </summary>
public sealed partial class AsistenciaWhatsAppService : IAsistenciaWhatsApp, IAsistenciaAvisos
{
    /// <summary>
    /// Upper bound in days for link lifetime: the schedule link always uses it, and the configured
    /// clock-in lifetime is clamped to it.
    /// </summary>
    private const int MaxDiasEnlace = 30;

    private readonly ICompanyContext _company;
    private readonly IHttpContextAccessor _http;
    /// <summary>
    /// Services are resolved from this provider per call, so PersonalBases, the relay and the AI
    /// service are fetched only on the paths that need them.
    /// </summary>
    private readonly IServiceProvider _sp;
    private readonly ILogger<AsistenciaWhatsAppService> _log;

    public AsistenciaWhatsAppService(ICompanyContext company, IHttpContextAccessor http, IServiceProvider sp, ILogger<AsistenciaWhatsAppService> log)
    {
        _company = company;
        _http    = http;
        _sp      = sp;
        _log     = log;
    }

    /// <summary>Interpreta un texto con <see cref="AsistenciaAiIntentParser"/>. Estático y público para test.</summary>
    public static string? Interpretar(string texto)
        => AsistenciaAiIntentParser.Interpretar(texto);

    /// <summary>¿La compañía tiene activada la asistencia por WhatsApp?</summary>
    private static async Task<bool> AsistenciaWhatsAppActivaAsync(SqlConnection db)
        => await ConfigEmpresa.LeerAsync(db, "AsistenciaWhatsApp") == "1";

    // ------------------------------------------------------------------ texto identificado

    public async Task<(bool Handled, string Texto, string Boton, string Url)> TryAsync(string telefono, string texto)
    {
        // Tenant actual = el subdominio del dispatcher. Si no hay no se contesta.
        var empresa = _company.EmpresaActual;
        // With no current company nothing is handled; otherwise the company key is passed on as
        // the preferred key when ordering databases.
        if (string.IsNullOrEmpty(empresa)) return (false, null!, null!, null!);
        return await TryRelayAsync(telefono, texto, empresa, RelayBaseUrl());
    }

    /// <summary>Como <see cref="TryAsync"/> pero con la URL pública conocida explícitamente
    /// (el relay corre en background, sin petición HTTP).</summary>
    public Task<(bool Handled, string Texto, string Boton, string Url)> TryRelayAsync(string telefono, string texto, string urlPublica)
        => TryRelayAsync(telefono, texto, null, urlPublica);

    /// <summary>
    /// Returns Handled false when the text has no intent or no database matches the phone; past
    /// that point Handled is always true, even when no link is sent.
    /// </summary>
    private async Task<(bool Handled, string Texto, string Boton, string Url)> TryRelayAsync(string telefono, string texto, string? comercial, string baseUrl)
    {
        var intencion = Interpretar(texto);
        if (intencion == null) return (false, null!, null!, null!);

        var bases = _sp.GetRequiredService<PersonalBases>();

        // emp, db and emple are set together, and only when one database passes every check.
        string? emp = null;
        SqlConnection? db = null;
        (int Id, string Nombre, int? ComercialId)? emple = null;
        // Primero las bases del comercial indicado; la empresa sale de la base del ganador.
        foreach (var (k, cs) in bases.ConPersonal().OrderBy(x =>
                     comercial != null && string.Equals(bases.ComercialParaWhatsApp(x.Item1), comercial, StringComparison.OrdinalIgnoreCase) ? 0 : 1))
        {
            // Databases whose ComercialParaWhatsApp mapping equals comercial, ignoring case, sort
            // first; with comercial null every key ranks the same and the stable OrderBy keeps
            // ConPersonal's order. Each candidate gets its own connection: the winner is disposed
            // by the using block below, every other one right after its checks.
            var probe = new SqlConnection(cs);
            // The checks short-circuit in order (TieneTelefonoMovilAsync, the feature flag, then
            // the phone lookup), and the first database passing all three wins.
            if (await EmpleadoWa.TieneTelefonoMovilAsync(probe)
                && await AsistenciaWhatsAppActivaAsync(probe)
                && await EmpleadoWa.ResolverAsync(probe, telefono) is { } r)
            {
                emp = k; db = probe; emple = r;
                break;
            }
            probe.Dispose();
        }
        // Any of the three still null means no database matched.
        if (db == null || emple == null || emp == null) return (false, null!, null!, null!);

        using (db)
        {
            var (id, nombre, _) = emple.Value;
            if (intencion == "horario")
            {
                // With no published schedules the reply is still handled but carries no button or
                // URL.
                if (!await HorarioPortal.HayHorariosAsync(db))
                    return (true, "Aún no hay horarios publicados para ti.", null!, null!);
                var token = await PortalEnlaces.CrearAsync(db, emp, id, "portal_horario", MaxDiasEnlace, null);
                _log.LogInformation("WhatsApp asistencia: enlace de horario enviado al empleado {Id}", id);
                return (true, $"Hola {nombre}, aquí tienes tu horario. El enlace caduca en {MaxDiasEnlace} días.",
                    "Ver mi horario", baseUrl + "/Portal/Horario?t=" + Uri.EscapeDataString(token));
            }

            // Clock-in link lifetime comes from AsistenciaWhatsAppDiasEnlace clamped to 1..30: 45
            // becomes 30, 0 becomes 1, and a missing or non-numeric value falls back to 3.
            var dias = int.TryParse(await ConfigEmpresa.LeerAsync(db, "AsistenciaWhatsAppDiasEnlace"), out var d)
                ? Math.Clamp(d, 1, MaxDiasEnlace) : 3;
            // The generic intent fichar passes null as the action; any other intent is passed as
            // is, together with the phone.
            var tokenFichaje = await PortalEnlaces.CrearFichajeAsync(db, emp, id, intencion == "fichar" ? null : intencion, telefono, dias, null, null);
            var url = baseUrl + "/Portal/Fichaje?t=" + Uri.EscapeDataString(tokenFichaje);
            string accion;
            // Any intent other than the four named actions, including fichar, gets the generic
            // wording.
            switch (intencion)
            {
                case "entrada": accion = "registrar tu entrada"; break;
                case "salida":  accion = "registrar tu salida"; break;
                case "pausa":   accion = "iniciar tu pausa"; break;
                case "vuelta":  accion = "volver de la pausa"; break;
                default:        accion = "fichar"; break;
            }
            _log.LogInformation("WhatsApp asistencia: enlace de fichaje enviado al empleado {Id}", id);
            return (true, $"Hola {nombre}, pulsa el botón para {accion}. El enlace caduca en {dias} días.", "Fichar", url);
        }
    }

    /// <summary>URL base de la petición actual; https salvo en local.</summary>
    private string RelayBaseUrl()
    {
        // Outside an HTTP request the base is empty and the links start at /Portal; the public
        // TryRelayAsync supplies its own URL instead.
        var r = _http.HttpContext?.Request;
        if (r == null) return "";
        var host = r.Host.Value ?? "";
        var scheme = host.StartsWith("localhost", StringComparison.OrdinalIgnoreCase) || host.StartsWith("127.") ? r.Scheme : "https";
        return scheme + "://" + host;
    }

    /// <summary>El relay local si está en uso y la compañía tiene activada la asistencia por WhatsApp.</summary>
    private async Task<IWhatsAppRelay> RelayParaAsync(string empresa)
    {
        var local = _sp.GetService<IWhatsAppRelay>();
        if (local is { EnUso: true })
        {
            var bases = _sp.GetRequiredService<PersonalBases>();
            // The company's staff database is preferred, falling back to the company's own
            // connection string.
            var cs = bases.ConnectionStringFor(empresa, false) ?? _company.GetConnectionStringFor(empresa);
            await using var probe = new SqlConnection(cs);
            if (await AsistenciaWhatsAppActivaAsync(probe)) return local;
        }
        // Null when the relay is not in use or the feature is off for this company.
        return null!;
    }

    public async Task EnviarTextoAsync(string empresa, string telefono, string texto)
    {
        var local = _sp.GetService<IWhatsAppRelay>();
        // When the relay is in use the method returns after this branch, so the AI service is
        // never used, even when RelayParaAsync yields null and nothing is sent.
        if (local is { EnUso: true })
        {
            var relay = await RelayParaAsync(empresa);
            if (relay != null)
            {
                var (ok, baja, err) = await relay.EnviarAsync(telefono, texto, null, null);
                // A failed send is only logged; baja selects a fixed reason instead of the error
                // text.
                if (!ok) _log.LogWarning("WhatsApp asistencia: el relay de staff.example no envio ({Err})", baja ? "tel. dado de baja" : err);
            }
            return;
        }
        if (await EnviarIaAsync(empresa) is { } iaTxt)
        {
            await iaTxt.SendTextMessageAsync(telefono, texto);
        }
    }

    public async Task EnviarEnlaceAsync(string empresa, string telefono, string texto, string boton, string url)
    {
        var local = _sp.GetService<IWhatsAppRelay>();
        if (local is { EnUso: true })
        {
            var relay = await RelayParaAsync(empresa);
            if (relay != null)
            {
                var (ok, baja, err) = await relay.EnviarAsync(telefono, texto, boton, url);
                if (!ok) _log.LogWarning("WhatsApp asistencia: el relay de staff.example no envio ({Err})", baja ? "tel. dado de baja" : err);
            }
            return;
        }
        var ia = await EnviarIaAsync(empresa);
        // The concrete WhatsAppAIService can send a button; any other implementation gets the URL
        // appended on its own line.
        if (ia is WhatsAppAIService d) await d.SendCtaUrlAsync(telefono, texto, boton, url); // botón CTA-URL
        else if (ia != null) await ia.SendTextMessageAsync(telefono, $"{texto}\n{url}");
    }

    /// <summary>El servicio IA de WhatsApp de la compañía; nulo si no tiene activada la
    /// asistencia por WhatsApp.</summary>
    private async Task<IWhatsAppAIService> EnviarIaAsync(string empresa)
    {
        var bases = _sp.GetRequiredService<PersonalBases>();
        var cs = bases.ConnectionStringFor(empresa, false) ?? _company.GetConnectionStringFor(empresa);
        // Null when the feature is off, so callers send nothing.
        await using (var probe = new SqlConnection(cs))
            if (!await AsistenciaWhatsAppActivaAsync(probe)) return null!;
        var empCanon = bases.ComercialParaWhatsApp(empresa) ?? empresa;
        // If the request has no CompanyKey yet, it is set before the AI service is resolved, to
        // the ComercialParaWhatsApp mapping or the given key when there is none; outside a request
        // nothing is set.
        if (_http.HttpContext is { } ctx && !ctx.Items.ContainsKey("CompanyKey"))
            ctx.Items["CompanyKey"] = empCanon;
        return _sp.GetService<IWhatsAppAIService>()!;
    }
}
