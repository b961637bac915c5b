using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using SynoBex.Services;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// Asistencia del equipo: cálculo semanal por empleado y centro, resumen,
/// revisión de incidencias y asignación de turnos.
/// </summary>
public partial class AsistenciaController : ControllerBase { }
