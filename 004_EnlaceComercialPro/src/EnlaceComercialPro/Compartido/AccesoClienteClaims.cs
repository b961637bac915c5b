/*
 * What the signed-in user may see of customers. Written from its callers (VentasPageController):
 * the whole customer list is for the roles the older clientes-lista-basica action let through
 * (Controllers/EnlaceComercialProController.cs), and a customer user's own customer is the
 * "ClienteId" claim that ClienteClaims reads.
 */
using System.Security.Claims;

namespace EnlaceComercialPro;

public static class AccesoClienteClaims
{
    private static readonly string[] RolesListaClientes = { "Admin", "Staff", "Administrador" };

    public static bool HasAccesoCliente(this ClaimsPrincipal user)
        => RolesListaClientes.Contains(user.FindFirst(System.Security.Claims.ClaimTypes.Role)?.Value);

    public static long? TryGetClienteClaveId(this ClaimsPrincipal user) => user.GetClienteId();
}
