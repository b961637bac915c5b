/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: saves
 * a place. Its selector is the mode Reenvios.GuardarLugarAsync takes (1 inserts, else updates).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> GuardarLugarAsync(System.Data.IDbConnection a, EnlaceComercialPro.Modulos.Asistencia.Datos.LugaresDatos.Lugar b, string c, int d) => EnlaceComercialPro.Modulos.Asistencia.Controllers.Reenvios.GuardarLugarAsync(a, b, c, d);
}
