/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: whether the employee's day is already covered by an approved justification. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<bool> JustificanteCubreDiaAsync(System.Data.IDbConnection a, int b, System.DateTime c, int d)
        => EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.CubreDiaAsync(a, b, c);
}
