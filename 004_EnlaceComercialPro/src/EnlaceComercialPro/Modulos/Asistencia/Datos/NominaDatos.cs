/*
 * Payroll-link check the attendance controller calls, written from its caller: whether the company's
 * shift history is kept with the payroll link. The check is compile-only (AsistenciaDatosSql.ConNomina),
 * its rule is not in the source, so the shift history answers an empty list here.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static partial class NominaDatos
{
    public static Task<bool> ConNominaAsync(IDbConnection db) => AsistenciaDatosSql.ConNomina(db);
}
