namespace EnlaceComercialPro.Services;

/// <summary>La base central (expedientes y tablas Movil_*).</summary>
public static class ExpedienteCentralSql
{
    public const string ConfigKey = "DefaultConnection";
}
