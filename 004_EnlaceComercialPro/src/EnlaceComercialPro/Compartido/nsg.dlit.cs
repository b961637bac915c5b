/*
 * Piece of nsg written from its caller (AsistenciaController.20, admin/completar), found in no nsg
 * file: the clocks' zone map (company and centre zones) for the day bound. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.Mapa> dlit(System.Data.IDbConnection a, int b)
        => EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.MapaAsync(a);
}
