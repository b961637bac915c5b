/*
 * Decides whether a dynamic attendance record passes an optional set of allowed centers and an
 * optional selected center.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        private sealed partial class FiltroCentros
        {
            /// <summary>
            /// When alcance is set, a record without centroTrabajoId always fails, even if centro
            /// is 0.
            /// </summary>
            internal bool EstaEnAlcance(dynamic x) =>
                (alcance == null || (x.centroTrabajoId != null && alcance.Contains((int) x.centroTrabajoId)))
                && (!centro.HasValue || (centro == 0 ? x.centroTrabajoId == null : x.centroTrabajoId == centro));
        }
    }
}
