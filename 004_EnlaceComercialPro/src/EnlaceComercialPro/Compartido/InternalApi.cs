/*
 * Names the internal API shares with the login: the claim that carries a customer user's customer
 * id ("ClienteId", as the login issues it and ClienteClaims reads it). Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public static class InternalApi
{
    public const string ClaimClienteId = "ClienteId";
}
