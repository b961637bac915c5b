namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

/// <summary>State of the employee app's attendance screen (written from its callers).</summary>
public enum EstadoAsistApp
{
    Listo,
    Activo = Listo,
    SinTablas,
    NoActivo,
    Tope
}
