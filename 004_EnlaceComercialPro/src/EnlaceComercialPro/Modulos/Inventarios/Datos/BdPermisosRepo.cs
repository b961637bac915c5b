/*
 * Compile-only stand-in for the delete of the support view's derived rows that InventoryRepository.SucursalesFotoCombinada.cs
 * runs. Its text is not in the source: the member answers "", so that step does not run here.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

internal static class BdPermisosRepo
{
    internal static string SqlDeleteVistaSoporteDerivados => "";
}
