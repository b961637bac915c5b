/*
 * Compile-only stand-in for the platform's shared texts that the attendance controller's bulk shift
 * import (AsistenciaController.AplicarExcelTurnos.cs) names: the texts are not in the source, so every member answers "".
 */
namespace EnlaceComercialPro.Modulos.Plataforma;

internal static class PlataformaTextoComun
{
    internal const string SinFilasConTurnoAsignado = "";
    internal const string MotivoTurnoMasivoEstandar = "";
}
