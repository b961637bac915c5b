// Name of the main connection string (the one the older OAuthController and the program's settings use).
namespace EnlaceComercialPro;

public static class ConfigScope
{
    public static class PlanCompilacion
    {
        public const string CadenaPrincipal = "ConexionZALSAZO";
    }
}
