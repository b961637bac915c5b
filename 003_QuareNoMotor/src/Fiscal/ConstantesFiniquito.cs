/*
 * Claves, nombres y tipos de los renglones que arma FiniquitoCalculator, con los apoyos de
 * fechas y tasas que usa.
 */
namespace QuareNo.Motor.Fiscal;

/// <summary>Tipo de renglón del finiquito: 'P' percepción, 'D' deducción.</summary>
public static class modTipoConceptoF
{
    public const char CNC_PERCEPCIÓN = 'P';
    public const char CNC_DEDUCCIÓN = 'D';
}

/// <summary>Claves (NM_) y nombres (R_) de las percepciones del finiquito.</summary>
public static class modNombreConcepto1
{
    public const string NM_FINIQUITO_SUELDO = "FIN_SUELDO";
    public const string NM_FINIQUITO_SEPTIMO = "FIN_SEPTIMO";
    public const string NM_FINIQUITO_AGUINALDO = "FIN_AGUINALDO";
    public const string NM_FINIQUITO_VACACIONES = "FIN_VACACIONES";
    public const string NM_FINIQUITO_VACACIONES_PENDIENTES = "FIN_VACACIONES_PENDIENTES";
    public const string NM_FINIQUITO_PRIMA_VACACIONAL = "FIN_PRIMA_VACACIONAL";
    public const string NM_FINIQUITO_DESPENSA = "FIN_DESPENSA";
    public const string NM_FINIQUITO_OTRAS_PERCEPCIONES = "FIN_OTRAS_PERCEPCIONES";
    public const string NM_FINIQUITO_LIQUIDACION_IMSS = "FIN_INDEMNIZACION_90_DIAS";
    public const string NM_FINIQUITO_SEPARACION = "FIN_SEPARACION";
    public const string NM_FINIQUITO_PRIMA_ANTIGUEDAD = "FIN_PRIMA_ANTIGUEDAD";

    public const string R_FINIQUITO_SUELDO = "Sueldo pendiente";
    public const string R_FINIQUITO_AGUINALDO = "Aguinaldo proporcional";
    public const string R_FINIQUITO_SEPARACION = "Pago por separación";
}

/// <summary>Nombres (S_, R_) y claves (RET_) de percepciones y deducciones del finiquito.</summary>
public static class modDN
{
    public const string S_PER_SEPTIMO = "Séptimo día";
    public const string S_PER_VACACIONES = "Vacaciones";
    public const string S_PER_VACACIONESPENDIENTES = "Vacaciones pendientes";
    public const string R_PER_PRIMAVAC = "Prima vacacional";
    public const string S_PER_DESPENSA = "Despensa";
    public const string S_PER_OTRAS = "Otras percepciones";
    public const string RET_PER_IMSS = "Indemnización 90 días";
    public const string RET_PER_ANTIG = "Prima de antigüedad";

    public const string RET_ISRMENS = "FIN_ISR";
    public const string S_DED_ISR = "ISR";
    public const string RET_IMSS = "FIN_IMSS";
    public const string S_DED_IMSS = "Cuotas IMSS";
    public const string S_DED_INFONAVIT = "FIN_INFONAVIT";
    public const string R_DED_INFONAVIT = "Crédito INFONAVIT";
    public const string S_DED_FONACOT = "FONACOT";
    public const string S_DED_ALIMENTICIA = "Pensión alimenticia";
    public const string S_FINIQUITO_OTROS = "Otros descuentos";

    /// <summary>
    /// Días de residuo sobre los años completos a partir de los cuales se cuenta un año más de
    /// exención (LISR art. 93-XIII: la fracción de más de seis meses cuenta como año).
    /// </summary>
    public const int F_FINIQUITO_ANTIG_RESIDUO_UMBRAL = 182;
}

public static class modTiempos
{
    /// <summary>Años cumplidos (aniversarios completos) entre dos fechas.</summary>
    public static int DatediffY(DateTime desde, DateTime hasta) => FiniquitoCalculator.AniosCumplidos(desde, hasta);
}

/// <summary>Tasas IMSS con que se calcula la cuota obrera sobre el SBC diario del finiquito.</summary>
public static class ImssOrigen
{
    public static TasasImss BaseSbcDiaria => TasasImss.Lss2020();
}
