// Return paths and Google endpoints of the OAuth mail link (routes of the module OAuthController; URLs as the older copy uses them).
namespace EnlaceComercialPro;

public static class SuiteIntegration
{
    public const string oAuthCorreoMicrosoftRegreso = "/api/oauth/callback";
    public const string oAuthCorreoGoogleRegreso = "/api/oauth/google/callback";
    public const string oAuthGoogleToken = "https://oauth2.googleapis.com/token";
    public const string oAuthGoogleUserInfo = "https://openidconnect.googleapis.com/v1/userinfo";
}
