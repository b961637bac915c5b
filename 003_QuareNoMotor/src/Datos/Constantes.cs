namespace QuareNo.Motor.Datos;

/// <summary>
/// Valores de EcpVigenciaTiempo.VigenciaOficialModulo que identifican cada tabla fiscal.
/// </summary>
public static class Constantes
{
    public const string TIPO_TABLA_ISR_MENSUAL = "ISR_MENSUAL";
    public const string TIPO_SUBSIDIO_EMPLEO_MENSUAL = "SUBSIDIO_EMPLEO_MENSUAL";
}
