using System.Data.Common;
using SynoBex.DatosEmpleado;
using SynoBex.Filters;
using SynoBex.Interfaces;
using SynoBex.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Cuestionario.Servicios;
using SynoBex.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Utilidades.Services.Email;
using Google.Apis.Calendar.v3;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace SynoBex.Modulos.Asistencia.Controllers
{
    /// <summary>
    /// Control de asistencia: capa REST bajo <c>/api/rrhh/asistencia</c> con la política <c>"Interno"</c>.
    /// El motor de cálculo es <c>AsistenciaCalculo</c>.
    /// </summary>
    [ApiController]
    [Route("api/rrhh/asistencia")]
    [Authorize(Policy = "Interno")]
    [RequiresPermission("Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig")]
    [RequierePersonal]
    public partial class AsistenciaController : ControllerBase
    {
    }
}
