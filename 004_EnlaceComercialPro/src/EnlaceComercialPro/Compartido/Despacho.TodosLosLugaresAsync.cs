/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: the
 * place catalogue (Reenvios). The selector is hidden; the one target its call shows is called
 * directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Asistencia.Datos.LugaresDatos.Lugar>> TodosLosLugaresAsync(System.Data.IDbConnection a, int b) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.TodosLosLugaresAsync(a, b);
}
