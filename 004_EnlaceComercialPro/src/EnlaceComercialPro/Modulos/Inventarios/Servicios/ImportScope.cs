/*
 * Compile-only stand-in for the import's limits read by ProductosSDKController.ImportacionEjecutar.cs. Their values
 * are not in the source: each answers 0, so the JSON import returns no per-row warnings here (it
 * still counts the skipped rows).
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ImportScope
{
    public const int MaxAdvertencias = 0;
}
