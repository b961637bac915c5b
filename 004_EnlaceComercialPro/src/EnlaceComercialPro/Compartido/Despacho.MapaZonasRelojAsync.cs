/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: the clocks' zone map (company and centre zones) for the day bound. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.Mapa> MapaZonasRelojAsync(System.Data.IDbConnection a, int b)
        => EnlaceComercialPro.Modulos.Asistencia.Servicios.RelojAsistencia.MapaAsync(a);
}
