/*
 * The payroll readers that the attendance record's payroll step (AsistenciaController.ActaYRelay.cs,
 * InsertarArtefactosIncidenciasAsync) calls, written from that call over the module's and Personal's
 * built payroll readers: the payroll days with their card in a half-open range (NominaLecturaDatos),
 * the payroll index of codes and fiscal ids (NominaVinculo), and number and code of each payroll
 * employee (NominaLecturaDatos). A local employee is found in payroll by its stored employee id when
 * payroll knows that code, else by its tax id. The payroll table names are compile-only
 * (ModeloBritevex), so these reads do not run here.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Incidencias de nómina que pueden justificar un día.</summary>
internal static class CrudsCons
{
    /// <summary>Por número de empleado de nómina, los días del rango [desde, hasta1) con su tarjeta.</summary>
    public static Task<List<(int N, string Tarjeta, DateTime Fecha)>> Calificables(IDbConnection ndb, DateTime desde, DateTime hasta1)
        => NominaLecturaDatos.DiasDeTarjetasAsync(ndb, desde, hasta1);
}

/// <summary>Empleados de nómina: índice de códigos y cruce con los empleados locales.</summary>
internal static class Empleados
{
    public static Task<IndiceNomina> ResolverIndices(IDbConnection ndb) => NominaVinculo.CargarAsync(ndb);

    /// <summary>Número y código de cada empleado de nómina.</summary>
    public static Task<List<(int N, string Codigo)>> ClavesExpediente(IDbConnection ndb) => NominaLecturaDatos.CodigosEmpleadoAsync(ndb);

    /// <summary>
    /// Código de nómina de un empleado local: su id de empleado si nómina lo conoce, si no el que
    /// ligue su RFC; (null, null) sin coincidencia. El índice no guarda números ni teléfonos.
    /// </summary>
    public static (string? Codigo, string? Por) ResolverExp(IndiceNomina idx, string? numero, string? empleado, string? nif, string? telefono)
    {
        var e = (empleado ?? "").Trim();
        if (e.Length > 0 && idx.Codigos.Contains(e)) return (e, "CODIGO");
        return NominaVinculo.Buscar(idx, null, null, nif);
    }
}
