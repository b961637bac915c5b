/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * company location rules (Reenvios). The selector is hidden; the one target its call shows is
 * called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.ReglasEmpresa> ReglasUbicacionEmpresaAsync(System.Data.IDbConnection a, int b) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.ReglasUbicacionAsync(a, b);
}
