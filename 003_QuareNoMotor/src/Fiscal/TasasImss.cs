namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Tasas IMSS por periodo (vigencia).
/// </summary>
public sealed record TasasImss(
    decimal InvVidaObr,           // 0.625%  Invalidez y vida obrera
    decimal InvVidaPat,           // 1.75%   Invalidez y vida patronal
    decimal CesantiaObr,          // 1.125%  Cesantía obrera
    decimal CesantiaPat,          // 3.15%   Cesantía patronal (vigencia LSS 2020)
    decimal RetiroPat,            // 2%      Retiro/SAR
    decimal EnfMatCuotaFijaUma,   // 20.40%  Cuota fija E&M
    decimal EnfMatExcedenteObr,   // 0.40%   Excedente obrera
    decimal EnfMatExcedentePat,   // 1.10%   Excedente patronal
    decimal EnfMatPrestDineroObr, // 0.25%   Prestaciones en dinero obrera
    decimal EnfMatPrestDineroPat, // 0.70%   Prestaciones en dinero patronal
    decimal EnfMatGastosMedObr,   // 0.375%  Gastos médicos obrera
    decimal EnfMatGastosMedPat,   // 1.05%   Gastos médicos patronal
    decimal GuarderiaPat,         // 1%      Guardería y prestaciones sociales
    decimal InfonavitPat)         // 5%      INFONAVIT
{
    /// <summary>Tabla de cesantía patronal vigente para este periodo.</summary>
    public CesantiaPatronal.Vigencia? CesantiaTabla { get; init; }

    /// <summary>
    /// Tasas de la LSS vigentes en 2020.
    /// </summary>
    public static TasasImss Lss2020() => new(
        InvVidaObr:           0.00625m,
        InvVidaPat:           0.0175m,
        CesantiaObr:          0.01125m,
        CesantiaPat:          0.0315m,    // Vigencia LSS 2020
        RetiroPat:            0.02m,      // 2% SAR
        EnfMatCuotaFijaUma:   0.2040m,
        EnfMatExcedenteObr:   0.0040m,
        EnfMatExcedentePat:   0.0110m,
        EnfMatPrestDineroObr: 0.0025m,
        EnfMatPrestDineroPat: 0.0070m,
        EnfMatGastosMedObr:   0.00375m,
        EnfMatGastosMedPat:   0.0105m,
        GuarderiaPat:         0.01m,
        InfonavitPat:         0.05m);

    /// <summary>
    /// Tasas LSS reforma 2021-2030 por periodo. La tabla de cesantía patronal es la
    /// de la vigencia que aplica a la fecha del periodo.
    /// </summary>
    public static TasasImss LssReforma(DateOnly fechaPeriodo, bool zonaFrontera = false) =>
        Lss2020() with { CesantiaTabla = CesantiaPatronal.Vigente(fechaPeriodo, zonaFrontera) };
}
