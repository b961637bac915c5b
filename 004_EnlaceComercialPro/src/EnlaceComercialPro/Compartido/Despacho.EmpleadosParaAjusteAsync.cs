/*
 * Piece of Despacho written from its caller (AsistenciaController.Completar.cs, admin/completar), found in no Despacho
 * file: each active employee's shift, centre and name (id, shift, centre, name) for a list of ids. The selector is hidden; the one target its call shows is called directly.
 */
internal static partial class Despacho
{
    internal static async System.Threading.Tasks.Task<System.Collections.Generic.List<(int, int?, int?, string)>> EmpleadosParaAjusteAsync(System.Data.IDbConnection a, System.Collections.Generic.List<int> b, int c)
        => System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(
            await SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ParaAjusteAsync(a, b), x => (x.Id, x.TurnoId, x.CentroId, x.NombreCompleto)));
}
