/*
 * The user guide's names of tables that AsistenciaController.ReglasYPermutas.cs puts in its messages, written
 * from that caller. The guide's label list is not in the source, so a table is named as it stands.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class GuiaUsuario
{
    public static string Tabla(string? tabla) => tabla ?? "";
}
