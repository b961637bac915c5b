/*
 * The payroll services AsistenciaController.GuardarConfig.cs names (another generation's), pointed at the
 * module's built readers: the concept and hour-key checks at NominaLecturaDatos (payroll
 * catalogue), the settings store at AsistConfigDatos (ECP_AsistConfig upsert).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController
    {
        private static Task<bool> TablaCfgExisteAsync(IDbConnection db, IDbTransaction? tx) => AsistConfigDatos.ExisteAsync(db, tx);
    }

    internal static class ConceptoCalculoService
    {
        /// <summary>Lo que rige el incentivo: el porcentaje cuando es positivo, si no el monto
        /// (la regla de <see cref="AsistenciaController.CfgCierre.MontoAsis"/>); 0 = apagado.</summary>
        public static decimal Monto(decimal monto, decimal pct) => pct > 0 ? pct : monto;
    }

    internal static class NominaValidadorService
    {
        public static Task<bool> ExisteConceptoOrigenAsync(IDbConnection ndb, int? numero) => NominaLecturaDatos.ExistePercepcionAsync(ndb, numero);
        public static Task<bool> ExisteClaveHoraAsync(IDbConnection ndb, string clave) => NominaLecturaDatos.ExisteIncidenciaPorHorasAsync(ndb, clave);
    }

    internal static class NominaConfiguracionBdService
    {
        public static Task GuardarCfgAsync(IDbConnection db, IDictionary<string, string> valores, IDbTransaction? tx)
            => AsistConfigDatos.GuardarAsync(db, valores, tx);
    }
}
