// Configuration keys the OAuth mail link reads; the names are those the older Controllers/OAuthController reads.
namespace EnlaceComercialPro;

public static class SuiteConfig
{
    public static class JwtDefaults
    {
        public const string MicrosoftClientId = "AzureAD:ClientId";
        public const string MicrosoftClientSecret = "AzureAD:ClientSecret";
        public const string MicrosoftTenant = "AzureAD:TenantId";
        public const string GoogleClientId = "GoogleOAuth:ClientId";
        public const string GoogleClientSecret = "GoogleOAuth:ClientSecret";
        public const string AccessToken = "access_token";
    }
}
