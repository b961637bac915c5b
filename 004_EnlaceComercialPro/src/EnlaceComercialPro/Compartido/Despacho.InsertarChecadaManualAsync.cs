/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: a punch entered by hand, inside the transaction. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task InsertarChecadaManualAsync(System.Data.IDbConnection a, int b, System.DateTime c, string d, int? e, string f, string g, string h, System.Data.IDbTransaction i, int j)
        => EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.InsertarManualAsync(a, b, c, d, e, f, g, h, i);
}
