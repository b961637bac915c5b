/*
 * The clock-in reads and writes of the batch review (SynoBex AsistenciaController.RevisarLote.cs,
 * RevisarChecadasAsync), written from its calls over ChecadasDatos: the records under review by id
 * and the review decision. The punches table keeps the reviewer's name only, so the user id the
 * call passes is not stored.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static partial class AsistenciaDatos
{
    public static Task<List<RevRow>> ObtenerPorIdsAsync(IDbConnection db, long[] ids) => ChecadasDatos.EnRevisionAsync(db, ids);

    public static Task<int> RevisarChecadaAsync(IDbConnection db, long id, bool aceptar, string usuario, string? nota, long? usuarioId)
        => ChecadasDatos.RevisarAsync(db, id, aceptar, usuario, nota);
}
