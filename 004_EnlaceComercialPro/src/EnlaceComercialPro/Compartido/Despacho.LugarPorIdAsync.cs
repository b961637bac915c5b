/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: one
 * place (Reenvios). The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Datos.LugaresDatos.Lugar?> LugarPorIdAsync(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.LugarPorIdAsync(a, b, c);
}
