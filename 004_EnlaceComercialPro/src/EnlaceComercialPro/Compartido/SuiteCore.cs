/*
 * Holds the bearer authentication scheme name as one shared constant.
 */
namespace EnlaceComercialPro;

public static class SuiteCore
{
    public static class Constantes
    {
        public const string EsquemaBearer = "Bearer";
    }
}
