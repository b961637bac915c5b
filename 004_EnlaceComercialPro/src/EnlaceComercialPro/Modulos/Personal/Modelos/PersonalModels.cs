/*
 * Plain data shapes with one computed check: history facts, sync events, work-centre periods and
 * documents describe an employee file, a nullable-date request carries termination input, a text
 * shape feeds per-document downloads, and a dashboard aggregate nests alerts that each list
 * affected employees. String properties with an initializer start empty, while those without one
 * start as null, so consumers must handle both. Collections are created empty, so a fresh
 * dashboard or alert can be filled by adding to it without a null check.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Personal.Modelos;

/// <summary>
/// As a positional record, two instances with the same date, title, detail and tone compare equal,
/// and the values are set only at construction.
/// </summary>
public sealed record HechoHistoria(
    DateTime Fecha,
    string Titulo,
    string Detalle,
    string Tono);

public sealed class EventoSincExpediente
{
    public DateTime Fecha { get; set; }
    public string Tipo { get; set; } = "";
    /// <summary>
    /// Unlike the other strings in this class, this one has no initializer and stays null until
    /// assigned.
    /// </summary>
    public string Detalle { get; set; }
    public string Estado { get; set; } = "";
}

/// <summary>Periodo de alta/contratación en un centro (expediente).</summary>
public sealed class PeriodoCentroExp
{
    public string Centro { get; set; }
    public DateTime Inicio { get; set; }
    public DateTime? Fin { get; set; }
    public string Motivo { get; set; }
}

public sealed class DocumentoHistoria
{
    public string Tipo { get; set; } = "";
    public DateTime Fecha { get; set; }
}

public class MovilBajaReq
{
    public DateTime? Fecha { get; set; }
    public string Causa { get; set; }
    public string Notas { get; set; }
    public string Motivo { get => Causa; set => Causa = value; }
}

/// <summary>Descarga ZIP: TXT con datos del empleado por tipo de documento.</summary>
public sealed class DocumentoEmpleadoTexto
{
    public string TipoDoc { get; set; } = "Todos";
    public string Nombre { get; set; } = "";
    public string Rfc { get; set; } = "";
    public string Curp { get; set; } = "";
    public string Nss { get; set; } = "";
    public string Cp { get; set; } = "";
    /// <summary>
    /// True only when all five fields equal the empty string; a freshly built instance counts as
    /// empty, but a null assigned to any field makes this false.
    /// </summary>
    public bool Vacio => Nombre == ""
        && Rfc == ""
        && Curp == ""
        && Nss == ""
        && Cp == "";
}

public sealed class EmpleadoTableroMovil
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public string Nss { get; set; }
    public decimal? Sdi { get; set; }
    public string Estatus { get; set; } = "";
    public DateTime? FechaIngreso { get; set; }
    public string Docs { get; set; }
}

public sealed class MovimientoPorPresentarMovil
{
    public string Nss { get; set; } = "";
    public string Tipo { get; set; } = "";
    public DateTime Fecha { get; set; }
    public string Estatus { get; set; } = "";
    public string Nombre { get; set; } = "";
}

public sealed class RecibosCanceladosMovil
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public int N { get; set; }
}

/// <summary>Aviso: empleado afectado.</summary>
public sealed class EmpleadoAvisoMovil
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public string Detalle { get; set; } = "";
}

/// <summary>Aviso del tablero con sus empleados afectados.</summary>
public sealed class AvisoTableroMovil
{
    public string Clave { get; set; } = "";
    public string Titulo { get; set; } = "";
    public string Nivel { get; set; } = "";
    /// <summary>
    /// Starts as an empty list, so an alert with no affected employees still serialises a list
    /// rather than null.
    /// </summary>
    public List<EmpleadoAvisoMovil> Empleados { get; set; } = new();
}

/// <summary>Agrupador para escritorio o móvil.</summary>
public sealed class TableroPersonalMovil
{
    public int Activos { get; set; }
    public int Bajas { get; set; }
    /// <summary>
    /// Starts empty; Activos and Bajas are independent counters that nothing here derives from the
    /// alerts.
    /// </summary>
    public List<AvisoTableroMovil> Avisos { get; set; } = new();
}

public sealed class EmpleadoNominaCpq
{
    /// <summary>
    /// Only this string has an initializer; every other string in the class is null until set.
    /// </summary>
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; }
    public string Paterno { get; set; }
    public string Materno { get; set; }
    public string NombreLargo { get; set; }
    public string Curp { get; set; }
    public string Rfc { get; set; }
    public string Nss { get; set; }
    public string Cp { get; set; }
    public string Correo { get; set; }
    public string Telefono { get; set; }
    /// <summary>
    /// The hire, rehire and termination dates are all nullable, so a record may carry any
    /// combination of them.
    /// </summary>
    public DateTime? FechaAlta { get; set; }
    public DateTime? FechaReingreso { get; set; }
    public decimal? Sd { get; set; }
    public decimal? Sdi { get; set; }
    public string Periodicidad { get; set; }
    public string Puesto { get; set; }
    public string Departamento { get; set; }
    public string Entidad { get; set; }
    public string Base { get; set; }
    public string Umf { get; set; }
    public string Estado { get; set; }
    public DateTime? FechaBaja { get; set; }
    public string TurnoCpq { get; set; }
    public string RegPat { get; set; }
}
