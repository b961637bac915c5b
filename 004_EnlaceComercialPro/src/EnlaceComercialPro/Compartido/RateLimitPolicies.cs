/*
 * Rate-limit policy names that controllers name through a constant (SincroniaPersonalController),
 * written from that caller: the policy the other controllers spell "HeavyOpPolicy".
 */
namespace EnlaceComercialPro.Security;

public static class RateLimitPolicies
{
    public const string HeavyOpPolicy = "HeavyOpPolicy";
}
