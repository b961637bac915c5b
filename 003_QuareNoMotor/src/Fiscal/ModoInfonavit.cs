namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Esquema de descuento del crédito INFONAVIT.
/// </summary>
public enum ModoInfonavit
{
    Porcentaje,
    CuotaFija,
    FactorDescuento
}
