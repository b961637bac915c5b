/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: the
 * company location rules (Reenvios). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.ReglasEmpresa> dlso(System.Data.IDbConnection a, int b) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.ReglasUbicacionAsync(a, b);
}
