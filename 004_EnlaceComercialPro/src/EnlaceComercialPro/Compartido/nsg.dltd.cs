/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: one
 * place (Reenvios). The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Datos.LugaresDatos.Lugar?> dltd(System.Data.IDbConnection a, int b, int c) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.LugarPorIdAsync(a, b, c);
}
