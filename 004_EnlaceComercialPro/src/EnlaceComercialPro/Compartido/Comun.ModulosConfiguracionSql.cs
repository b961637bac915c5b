/*
 * Compile-only stand-in: the statements of ModulosConfiguracionSql (module switches, menu manager,
 * audit rows) are not in the source, and the table they use is not named by any visible SQL (the
 * built ConfiguracionDatos takes its statements from the hidden table nsj). Every statement answers "".
 * The support key is the one ConfiguracionServicio's comments name; the audit labels are worded
 * from their names.
 */
namespace EnlaceComercialPro.Comun.Modulos.Sql;

public static class ModulosConfiguracionSql
{
    public const string InterruptoresModuloTodos = "";
    public const string Gestor = "";
    public const string AntesPorClave = "";
    public const string Upsert = "";
    public const string ValorPrevioModulo = "";
    public const string GuardarFila = "";
    public const string MovimientosBitacora = "";

    public const string SoporteWhatsApp = "WHATSAPP_SOPORTE_JARVIS";
    public const string AccGestorActivo = "Gestor de módulos: activo";

    public static string DetBitacoraActivo(string clave, string? antes, string? despues) =>
        $"{clave}: {antes ?? "(sin valor)"} -> {despues ?? "(sin valor)"}";
}
