/*
 * Written from EscritorioRemotoServicio and EscritorioRemotoController: the pieces they name over
 * the remote-desktop code that is in the build (RoomRegistry's session owners and revocations,
 * HostRegistry's announced machines, ReglasEscritorioRemoto's rules).
 */
using System.Net;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Services.EscritorioRemoto;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Owners of the live remote-desktop sessions (kept by RoomRegistry).</summary>
internal static class SesionesRd
{
    internal static void Registrar(string sid, string usuario, TimeSpan ttl) => RoomRegistry.RegistrarDueno(sid, usuario, ttl);

    internal static string? Propietario(string sid) => RoomRegistry.DuenoDe(sid);

    internal static bool PuedeFinalizar(string? propietario, string? yo, bool esAdmin)
        => ReglasEscritorioRemoto.PuedeCerrar(propietario, yo ?? "", esAdmin);

    internal static bool EsPropietario(string? tecnico, string? yo, bool esAdmin)
        => ReglasEscritorioRemoto.PuedeCerrarSegunBitacora(tecnico, yo ?? "", esAdmin);

    /// <summary>Ends the session: its code stops being valid and its relay sockets close.</summary>
    internal static void Quitar(string sid) => RoomRegistry.Revocar(sid);
}

/// <summary>The agent on the user's machine.</summary>
internal static class AgenteRd
{
    internal static string Comando(string scheme, string host, string agentToken)
        => ReglasEscritorioRemoto.ComandoAgente(scheme, host, agentToken);

    /// <summary>
    /// Sends the signed start job to an announced machine; false when it is not connected.
    /// ignoreAuth has no field in the start job HostRegistry sends.
    /// </summary>
    internal static Task<bool> ConectarAsync(string? machineId, string agentToken, string ignoreAuth, object[] iceServers)
        => HostRegistry.SendStartAsync(machineId ?? "", agentToken, ReglasEscritorioRemoto.SenalLocal, iceServers);
}

internal static class ClienteIp
{
    internal static string ResolverIpCliente(IPAddress? peer, string? cfConnectingIp)
        => ReglasEscritorioRemoto.IpTecnico(peer, cfConnectingIp);
}

internal static class ClaimsPrincipalRoles
{
    internal static bool IsInAnyRole(this ClaimsPrincipal user, string[] roles)
        => ReglasEscritorioRemoto.TieneAlguno(user.IsInRole, roles);
}

/// <summary>Log of the remote-desktop sessions (util_remoto_sesiones), through RdSesionSql.</summary>
internal static class RdSesionRepositorio
{
    internal static async Task RegistrarAsync(string cs, string sid, string? tecnico, string tipo, string? maquinaId,
        string? maquinaNombre, bool consentimiento, string? nota, string? ip)
    {
        await using var cn = new SqlConnection(cs);
        await cn.ExecuteAsync(RdSesionSql.Registrar,
            new { sid, tecnico, tipo, maquinaId, maquinaNombre, consentimiento, nota, ip });
    }

    internal static async Task<bool> ExisteAsync(string cs, string sid)
    {
        await using var cn = new SqlConnection(cs);
        return await cn.ExecuteScalarAsync<int>(RdSesionSql.Existe, new { sid }) > 0;
    }

    internal static async Task<string?> PropietarioAsync(string cs, string sid)
    {
        await using var cn = new SqlConnection(cs);
        return await cn.ExecuteScalarAsync<string?>(RdSesionSql.Propietario, new { sid });
    }

    internal static async Task CerrarAsync(string cs, string sid)
    {
        await using var cn = new SqlConnection(cs);
        await cn.ExecuteAsync(RdSesionSql.Cerrar, new { sid });
    }

    internal static async Task<List<dynamic>> ListarAsync(string cs, int dias)
    {
        await using var cn = new SqlConnection(cs);
        return (await cn.QueryAsync(RdSesionSql.Listar, new { dias })).ToList();
    }
}

/// <summary>
/// Compile-only stand-in for the statements of the session log: the table is named in the source
/// (util_remoto_sesiones, column tecnico_usuario) but its statements and other columns are not,
/// so every member answers "" and the log is not written or read here.
/// </summary>
internal static class RdSesionSql
{
    internal static string Registrar => "";
    internal static string Existe => "";
    internal static string Propietario => "";
    internal static string Cerrar => "";
    internal static string Listar => "";
}
