using System.Data.Common;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Google.Apis.Calendar.v3;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    /// <summary>
    /// Control de asistencia: capa REST bajo <c>/api/rrhh/asistencia</c> con la política <c>"Interno"</c>.
    /// El motor de cálculo es <c>AsistenciaCalculo</c>.
    /// </summary>
    public partial class AsistenciaController : ControllerBase
    {
    }
}
