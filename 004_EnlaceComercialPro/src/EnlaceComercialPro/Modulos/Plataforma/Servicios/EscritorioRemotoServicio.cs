/*
 * Creates, connects, lists and ends remote-desktop sessions for a ticket technician. Creation and
 * connection both get a fresh sid and two signed tokens from Preparar, ask the ICE provider for
 * servers for that sid, register the sid and user in SesionesRd, then log the event through
 * RegistrarSesionAsync. FinalizarAsync asks SesionesRd whether the caller may finish the session.
 * When SesionesRd knows no owner, it also checks the stored row before closing it and dropping the
 * sid. PrepararDescarga checks a signed download token before pointing at the transfer folder.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services.EscritorioRemoto;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Escritorio remoto del ticket: crea, conecta, lista y termina las sesiones.</summary>
public sealed partial class EscritorioRemotoServicio
{
    /// <summary>
    /// Signs the session tokens and validates download tokens.
    /// </summary>
    private readonly ISignedTokenService _tok;
    private readonly IConfiguration _config;
    private readonly ICrmDbContext _crm;
    private readonly ITurnIceProvider _turnIce;
    private readonly ILogger<EscritorioRemotoServicio> _log;

    public EscritorioRemotoServicio(ISignedTokenService tok, IConfiguration config,
        ICrmDbContext crm, ITurnIceProvider turnIce, ILogger<EscritorioRemotoServicio> log)
    {
        _tok = tok;
        _config = config;
        _crm = crm;
        _turnIce = turnIce;
        _log = log;
    }

    /// <summary>Genera el sid, los tokens firmados del técnico y del visor, y el TTL de la sesión.</summary>
    private (string Sid, string TkTecnico, string TkEvent, int TtlMin, TimeSpan Ttl) Preparar()
    {
        // The TTL comes from Rd:SessionTtlMin, or 120 minutes when unset, and the same span
        // governs both tokens and the SesionesRd entry.
        int ttlMin = _config.GetValue("Rd:SessionTtlMin", 120);
        var ttl = TimeSpan.FromMinutes(ttlMin);
        // Format "N" gives 32 hex digits with no hyphens.
        var sid = Guid.NewGuid().ToString("N");
        // Both payloads carry the same sid and differ only in the r field, so one session yields a
        // technician token and an event token that expire together.
        var tkTec = _tok.Generar("k=rd-remote;sid=" + sid + ";r=tecnico", ttl);
        var tkEvt = _tok.Generar("k=rd-remote;sid=" + sid + ";r=evento", ttl);
        return (sid, tkTec, tkEvt, ttlMin, ttl);
    }

    /// <summary>
    /// The technician token is returned twice: once as agentToken and once inside the command
    /// AgenteRd.Comando builds from scheme and host.
    /// </summary>
    public async Task<object> CrearSesionAsync(SessionReq req, string usuario, string scheme, string host, IPAddress? peer, string? cfConnectingIp)
    {
        var (sid, tkTec, tkEvt, ttlMin, ttl) = Preparar();
        var ice = _turnIce.IceServersFor(sid);
        // The sid is registered in memory before the database write. A failed write is only
        // logged, so the session is returned even without a stored row.
        SesionesRd.Registrar(sid, usuario, ttl);
        await RegistrarSesionAsync(sid, "sesion", null, req.Maquina, req.Consentimiento, req.ConsentimientoNota, usuario, peer, cfConnectingIp);
        return new
        {
            sessionId = sid,
            agentToken = tkTec,
            viewerToken = tkEvt,
            ttlMin,
            iceServers = ice,
            agentCommand = AgenteRd.Comando(scheme, host, tkTec),
        };
    }

    public async Task<object> ConectarAsync(ConectarReq req, string usuario, IPAddress? peer, string? cfConnectingIp)
    {
        var (sid, tkTec, tkEvt, _, ttl) = Preparar();
        var ice = _turnIce.IceServersFor(sid);
        var ignoreAuth = _config["Rd:IgnoreAuth"] ?? "false";
        SesionesRd.Registrar(sid, usuario, ttl);
        // When the agent call fails, the method returns null and writes no database row, so
        // callers must treat null as failure.
        if (!await AgenteRd.ConectarAsync(req.MachineId, tkTec, ignoreAuth, ice))
        {
            return null!;
        }

        // On this path the machine id fills both the id and the name columns.
        await RegistrarSesionAsync(sid, "conectar", req.MachineId, req.MachineId, req.Consentimiento, req.ConsentimientoNota, usuario, peer, cfConnectingIp);
        return new { sessionId = sid, viewerToken = tkEvt, iceServers = ice };
    }

    /// <summary>
    /// Returns false only when the caller is refused. A row that doesn't exist, or a database
    /// error, still counts as finished.
    /// </summary>
    public async Task<bool> FinalizarAsync(string sid, string? yo, bool esAdmin)
    {
        var propietario = SesionesRd.Propietario(sid);
        if (!SesionesRd.PuedeFinalizar(propietario, yo, esAdmin))
        {
            return false;
        }
        try
        {
            // With no owner in SesionesRd, ownership is checked against the stored row, and a sid
            // that has no row is treated as already closed.
            if (propietario is null)
            {
                if (!await RdSesionRepositorio.ExisteAsync(_crm.ConnectionString, sid))
                {
                    return true;
                }
                var ownerTk = await RdSesionRepositorio.PropietarioAsync(_crm.ConnectionString, sid);
                if (!SesionesRd.EsPropietario(ownerTk, yo, esAdmin))
                {
                    return false;
                }
            }

            await RdSesionRepositorio.CerrarAsync(_crm.ConnectionString, sid);
        }
        catch (Exception ex)
        {
            // Database errors are logged and swallowed, so the sid is still removed and true is
            // returned.
            _log.LogError(ex, "Error al finalizar sesión RD {Sid}", sid);
        }
        SesionesRd.Quitar(sid);
        return true;
    }

    /// <summary>Sesiones recientes de los últimos días.</summary>
    public async Task<object> SesionesAsync(int dias)
    {
        // dias is kept within 1 to 30, so 0 becomes 1 and 90 becomes 30.
        var rows = await RdSesionRepositorio.ListarAsync(_crm.ConnectionString, Math.Clamp(dias, 1, 30));
        return new { ok = true, rows };
    }

    /// <summary>Valida el token de descarga y resuelve el directorio de transferencia.</summary>
    public (string? Error, int Status, string? Ruta) PrepararDescarga(string? token)
    {
        // An empty token or one that fails validation is rejected before the payload is read.
        if (string.IsNullOrEmpty(token) || !_tok.Validar(token, out var payload))
            return ("token inválido", 400, null);
        var nombre = SignedTokenService.ExtraerCampo(payload, "n");
        if (nombre == null)
            return ("token sin nombre", 400, null);
        // Any slash or backslash in the n field is refused with 400.
        if (nombre.Contains('/') || nombre.Contains('\\'))
            return ("nombre inválido", 400, null);
        var dir = _config["Rd:TransDir"]
                  ?? Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                     + @"\TicketRemoto\trans";
        // A missing folder is reported as 500 because it depends on configuration, not on the
        // request.
        if (!System.IO.Directory.Exists(dir))
            return ("trans_dir no configurado", 500, null);
        return (null, 200, dir);
    }

    /// <summary>Registra la sesión en la base de datos. Best-effort: si falla, la sesión sigue.</summary>
    private async Task RegistrarSesionAsync(string sid, string tipo, string? maquinaId, string? maquinaNombre,
        bool consent, string? nota, string tecnico, IPAddress? peer, string? cfConnectingIp)
    {
        // IP resolution sits inside the try as well, so any failure is logged with sid, type and
        // technician and never reaches the caller.
        try
        {
            // Misma resolución de IP que el resto (ver ResolverIpCliente): el peer del proxy
            // marcaba a todas las máquinas con la misma IP.
            var ip = ClienteIp.ResolverIpCliente(peer, cfConnectingIp);
            // Text is cut to 200, 400 and 45 characters, and 45 fits the longest textual IPv6
            // form.
            await RdSesionRepositorio.RegistrarAsync(_crm.ConnectionString, sid,
                SignedTokenService.Truncar(tecnico, 200), tipo, SignedTokenService.Truncar(maquinaId, 200), SignedTokenService.Truncar(maquinaNombre, 200),
                consent, SignedTokenService.Truncar(nota, 400), SignedTokenService.Truncar(ip, 45));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al registrar sesión RD {Sid} ({Tipo}) por {Tecnico}", sid, tipo, tecnico);
        }
    }
}
