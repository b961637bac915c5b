/*
 * Holds the immutable inputs for one receipt calculation. Fields marked required must be set when
 * the record is created. ISR (gross) and the applied subsidy arrive already computed; the engine
 * copies the ISR onto the receipt and posts the subsidy negated, as a deduction that lowers it.
 */
using QuareNo.Motor.Fiscal;

namespace QuareNo.Motor.Modelo;

public sealed record ContextoCalculo
{
    public required decimal SueldoDiario { get; init; }
    public required decimal DiasPago { get; init; }

    /// <summary>Cantidad de séptimos a recibir (0 si tu cálculo va aparte, 1 si normal, etc.)</summary>
    public required int Septimos { get; init; }

    /// <summary>Salario Base de Cotización.</summary>
    public required decimal Sbc { get; init; }

    /// <summary>Días efectivamente laborados/cotizados.</summary>
    public required decimal DiasCotizadas { get; init; }

    /// <summary>Días de ausencia (restan a los laborados para cuotas IMSS enf/mat).</summary>
    public decimal DiasAusencia { get; init; }

    /// <summary>Días de incapacidad (restan igualmente de cuotas IMSS en este motor).</summary>
    public decimal DiasIncapacidad { get; init; }

    public required decimal Uma { get; init; }
    public required decimal PrimaRiesgo { get; init; }
    /// <summary>
    /// If this value's CesantiaTabla is null, the engine fills it using FechaPeriodo and
    /// ZonaFrontera.
    /// </summary>
    public required TasasImss TasasImss { get; init; }

    /// <summary>Tasa ISN del estado en decimal (ej. 0.03 = 3%).</summary>
    public required decimal TasaIsn { get; init; }

    /// <summary>% Infonavit literal (modo simple, legado).</summary>
    public decimal InfonavitValorPorc { get; init; }

    /// <summary>
    /// When a credit is present, the engine uses it and ignores InfonavitValorPorc. The two
    /// Infonavit inputs never both produce a deduction.
    /// </summary>
    public CreditoInfonavit? Infonavit { get; init; }

    /// <summary>Modo “TABLAS ISR/IMSS 2026”.</summary>
    public DateOnly? FechaPeriodo { get; init; }
    /// <summary>
    /// Read only alongside FechaPeriodo to pick the cesantía table, and otherwise has no effect.
    /// </summary>
    public bool ZonaFrontera { get; init; }

    /// <summary>ISR y subsidio precalculados por el llamador vía TablasIsr2026.</summary>
    public required decimal Isr { get; init; }
    public required decimal Subsidio { get; init; }

    /// <summary>Ahorro informativo (no afecta neto).</summary>
    public decimal AhorroInformativo { get; init; }
}
