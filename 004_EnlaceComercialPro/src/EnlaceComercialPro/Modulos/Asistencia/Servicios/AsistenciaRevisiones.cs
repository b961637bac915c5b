/*
 * The review of a flagged day (AsistenciaController.Supervision.cs, "revisar"), written from its caller over the
 * punches' own review reads and writes (ChecadasDatos): the day under review and the decision.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaRevisiones
{
    public static Task<RevRow?> LeerAsync(IDbConnection db, long id) => ChecadasDatos.ParaRevisarAsync(db, id);

    public static Task<int> RevisarAsync(IDbConnection db, long id, bool aceptar, string usuario, string? nota)
        => ChecadasDatos.RevisarAsync(db, id, aceptar, usuario, nota);
}
