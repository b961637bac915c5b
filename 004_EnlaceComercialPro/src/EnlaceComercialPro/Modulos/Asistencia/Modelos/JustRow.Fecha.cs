/*
 * A justification row as the AgregarJustificante and ConstruirSemana pieces of the attendance controller read it, written from those
 * callers: the day (Fecha, the first day it covers; rows imported from payroll, Id -1, cover one
 * day), the range (Inicio, Fin) and whether it waits for approval (Pendiente: the states
 * JustificantesDatos gives a request before it is resolved).
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed partial class JustRow
{
    public DateTime Fecha => FechaInicio.Date;
}

public sealed partial class JustRow
{
    // Como lo lee el cálculo de la semana (pieza ConstruirSemana): el rango y si espera aprobación.
    public DateTime Inicio => FechaInicio;
    public DateTime Fin => FechaFin;
    public bool Pendiente => Estado is "Solicitado" or "Enviado";
}
