/*
 * Compile-only holder for the internal parameter keys of the BriteVex editor that
 * ReglasBritevexConfiguracion.LlavesInternasEng names. Their texts are not in the source: each answers "".
 */
namespace EnlaceSuite.Shared;

public static class ConfiguracionPrefijos
{
    public const string CeaEmpSede = "";
    public const string CeaEmpUsuario = "";
    public const string CeaEmpPassword = "";
    public const string CeaUsePostgreSQL = "";
}
