/*
 * The day of a justification row as part .23 of the attendance controller reads it (Fecha), written
 * from that caller: the first day it covers. Rows imported from payroll (Id -1) cover one day.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed partial class JustRow
{
    public DateTime Fecha => FechaInicio.Date;
}
