/*
 * Piece of nsg written from its caller (AsistenciaController.20, admin/completar), found in no nsg
 * file: whether the employee's day is already covered by an approved justification. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class nsg
{
    internal static System.Threading.Tasks.Task<bool> dloc(System.Data.IDbConnection a, int b, System.DateTime c, int d)
        => EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.CubreDiaAsync(a, b, c);
}
