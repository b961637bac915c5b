/*
 * Runs a caller-supplied action on DynamicParameters, then returns that same instance so setup can
 * be chained inline.
 */
using Dapper;

internal static class DynamicParametersExtensions
{
    public static DynamicParameters Configurar(this DynamicParameters p, Action<DynamicParameters> a)
    {
        a(p);
        return p;
    }
}
