/*
 * Who may read a stored document and whose data a signed-in user may see. Written from its callers
 * (Modulos/Finanzas/Controllers/ContraReciboController): internal users see everything; an
 * external user is held to the customer of his "ClienteId" claim, and a counter-receipt's files
 * (CR/{id}/...) only to the user who is the receipt's authority (ContraRecibo.ID_UsuarioAutoridad,
 * the rule of the counter-receipt controller's pieces).
 */
using System.Globalization;
using System.Security.Claims;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro;

public static class ResourceAuthorization
{
    public static bool EsExterno(ClaimsPrincipal? user)
        => string.Equals(user?.FindFirst("TipoUsuario")?.Value, "Externo", StringComparison.OrdinalIgnoreCase)
           || user.GetClienteId() != null;

    public static long? ClienteIdDelUsuario(ClaimsPrincipal? user, long solicitado)
        => EsExterno(user) ? user.GetClienteId() : solicitado;

    public static string? RutDelUsuario(ClaimsPrincipal? user, string? rutSesion)
    {
        var rut = user?.FindFirst("rut")?.Value ?? user?.FindFirst("rfcEmpresa")?.Value ?? user?.FindFirst("rfc")?.Value;
        return string.IsNullOrWhiteSpace(rut) ? (string.IsNullOrWhiteSpace(rutSesion) ? null : rutSesion.Trim()) : rut.Trim();
    }

    public static string DecodificarRuta(string? ruta)
        => Uri.UnescapeDataString(ruta ?? "").Replace('\\', '/').Trim('/');

    public static async Task<bool> TieneAccesoAsync(string connectionString, ClaimsPrincipal? user, string rutaNormalizada)
    {
        if (!EsExterno(user)) return true;
        var partes = DecodificarRuta(rutaNormalizada).Split('/', StringSplitOptions.RemoveEmptyEntries);
        if (partes.Length < 3 || partes.Contains("..") || !string.Equals(partes[0], "CR", StringComparison.OrdinalIgnoreCase)
            || !int.TryParse(partes[1], NumberStyles.None, CultureInfo.InvariantCulture, out var idContraRecibo))
            return false;
        if (!long.TryParse(user?.Claims.FirstOrDefault(c => string.Equals(c.Type, "IdInfoUsuario", StringComparison.OrdinalIgnoreCase))?.Value, out var idUsuario) || idUsuario <= 0)
            return false;
        await using var conn = new SqlConnection(connectionString);
        var idAutoridad = await conn.QueryFirstOrDefaultAsync<long?>(
            "SELECT ID_UsuarioAutoridad FROM ContraRecibo WITH (NOLOCK) WHERE id_ContraRecibo = @idContraRecibo", new { idContraRecibo });
        return idAutoridad == idUsuario;
    }
}
