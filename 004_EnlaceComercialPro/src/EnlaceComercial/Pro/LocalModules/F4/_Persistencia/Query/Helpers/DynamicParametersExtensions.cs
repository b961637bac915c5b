/*
 * Runs a setup callback on a Dapper parameter set and returns that same set for chaining.
 */
namespace EnlaceComercial.Pro.LocalModules.F4._Persistencia.Query.Helpers;

internal static class DynamicParametersExtensions
{
    public static Dapper.DynamicParameters 
        Configure(this Dapper.DynamicParameters p, System.Action<Dapper.DynamicParameters> f)
    {
        f(p);
        return p;
    }
}
