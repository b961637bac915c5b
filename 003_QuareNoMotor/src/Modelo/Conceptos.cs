/*
 * Holds the description text of each line that MotorNomina puts on a receipt. Lines are found by
 * this text together with a type code, so changing a string changes what every lookup matches.
 */
namespace QuareNo.Motor.Modelo;

/// <summary>
/// Descripciones de las líneas del recibo que arma <see cref="MotorNomina"/>.
/// </summary>
public static class Conceptos
{
    public const string E1Sueldo = "Sueldo";
    public const string E3Septimos = "Séptimo día";
    public const string D5_InvVidaObr = "Invalidez y vida obrero";
    public const string D6_CesantiaObr = "Cesantía y vejez obrero";
    public const string D11_EnfMatObr = "Enfermedad y maternidad obrero";
    public const string TotalImssObr = "Total cuotas IMSS obrero";
    /// <summary>
    /// The subsidy text below appears under type "D" with a negative amount, next to this ISR line.
    /// </summary>
    public const string D2_Isr = "ISR";
    public const string P14_Subsidio = "Subsidio para el empleo";
    /// <summary>
    /// The three INFONAVIT texts share a common prefix that callers can match with StartsWith to
    /// find any credit line.
    /// </summary>
    public const string Dinf_Amort = "Crédito INFONAVIT (porcentaje)";
    public const string DinfCuotaFija = "Crédito INFONAVIT (cuota fija)";
    public const string DinfFactor = "Crédito INFONAVIT (factor de descuento)";
    public const string D21_Ahorro = "Ahorro";
    /// <summary>
    /// The employer texts are emitted under type "T" in this order, followed by the ISN line.
    /// </summary>
    public const string O5_InvVidaPat = "Invalidez y vida patronal";
    public const string O6_CesantiaPat = "Cesantía y vejez patronal";
    public const string O7_EnfMatPat = "Enfermedad y maternidad patronal";
    public const string O89_Retiro = "Retiro";
    public const string O93_Riesgo = "Riesgo de trabajo";
    public const string O97_Infonavit = "INFONAVIT patronal";
    public const string O98_Guarderia = "Guarderías y prestaciones sociales";
    public const string O13_Isn = "Impuesto sobre nómina";
}
