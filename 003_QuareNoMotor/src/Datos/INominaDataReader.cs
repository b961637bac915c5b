namespace QuareNo.Motor.Datos;

/// <summary>
/// Fuente de los datos fiscales de un empleado en un periodo.
/// </summary>
public interface INominaDataReader
{
    DatosFiscalesPeriodo CargarPeriodo(int idEmpleado, int idPeriodo);
}
