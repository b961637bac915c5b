using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using SynoBex.Services;
using SynoBex.Filters;
using SynoBex.Modulos.Asistencia.Contratos;
using SynoBex.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Expedientes.Contratos;
using SynoBex.Modulos.Plataforma.Servicios;

namespace SynoBex.Modulos.Asistencia.Controllers;

/// <summary>
/// Asistencia del equipo: cálculo semanal por empleado y centro, resumen,
/// revisión de incidencias y asignación de turnos.
/// </summary>
[Route("api/rrhh/asistencia")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig")]
[RequierePersonal]
public partial class AsistenciaController : ControllerBase { }
