/*
 * Compile-only stand-in for the statements of the combined-photo article (InventoryRepository.SucursalesFotoCombinada.cs):
 * its source, the last printed item, the delete and insert of the article and the structure steps.
 * Their text is not in the source: every member answers "", so that job does not run here.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

internal static class BdEstructuraConsultas
{
    internal static string SqlFuenteFotoCombinadaBase => "";
    internal static string SqlUltimoItemImpresoFotoCombinada => "";
    internal static string SqlDeleteArticuloFotoCombinada => "";
    internal static string SqlInsertArticuloFotoCombinada => "";
    internal static string SqlAsegurarFotoCombinadaExiste => "";
    internal static string SqlAsegurarFotoCombinadaPaso1 => "";
    internal static string SqlAsegurarFotoCombinadaPaso2 => "";
    internal static string SqlAsegurarFotoCombinadaPaso3 => "";
    internal static string SqlAsegurarFotoCombinadaPaso4 => "";
    internal static string SqlAsegurarFotoCombinadaFinal => "";
}
