/*
 * The pre-payroll register of a closed period that AsistenciaController.ReglasYPermutas.cs writes after its
 * measurement, written from that caller. Its store shows no logic anywhere in the source:
 * compile-only.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

internal static class CierrePrenominaService
{
    /// <summary>Compile-only.</summary>
    public static Task RegistrarPrenominaAsync(IDbConnection db, int id, AsistenciaController.Semana sem,
        object? rows, object? hh, object? ctx) => Task.CompletedTask;
}
