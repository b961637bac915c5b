namespace EnlaceSuite.Shared;

/// <summary>Claves de permiso que comparan los filtros <c>RequiresPermission</c> del checador.
/// Solo "Nomina" aparece como clave en la fuente; las demás no se ven en ella y quedan vacías
/// (un permiso vacío no lo tiene ningún usuario: pasan solo los roles de administración y "Nomina").</summary>
public static class Permisos
{
    public const string NOMINA = "Nomina";
    public const string RC_DISP = "";
    public const string PG_REG = "";
    public const string AsistenciaDispositivos = "";
}
