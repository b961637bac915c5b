/*
 * Shared payroll-period helpers that read a period's state through PeriodoNominaCandado and
 * interpret the result: 1 means posted, any value of 0 or more means the period exists, and a lock
 * reading above 0 means it is locked. AsegurarMutableAsync is the step to run before changing a
 * period. The optional SqlTransaction is passed through unchanged, so these reads run inside the
 * caller's transaction. Redondear rounds money to cents, and PrestacionEmpleado holds one
 * employee's year-end bonus and vacation figures together with diagnostic notes.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

// ════════════════════════════════════════════════════════════════════
// PeriodoNomina — constantes, clases y helpers compartidos del módulo
// Nomina.
// ════════════════════════════════════════════════════════════════════
public static partial class PeriodoNomina
{
    /// <summary>
    /// Carries only a message; AsegurarMutableAsync returns a state code rather than throwing this.
    /// </summary>
    public sealed class PeriodoBloqueadoException(string m) : Exception(m);

    internal const string MsgBloqueado =
        "el período está AFECTADO (sus acumulados ya están en " +
        "nom10011). Desafecta primero; si lo afectó BriteVex, desafecta desde BriteVex.";
    internal const string MsgOtraOperacion =
        "Otra operación sobre este período está en proceso. Intenta de nuevo en unos segundos.";

    /// <summary>1 = afectado.</summary>
    internal static async Task<bool> EstaAfectadoAsync(SqlConnection db, int idPeriodo,
                                                       SqlTransaction? tx = null)
        => await PeriodoNominaCandado.LeerEstadoAsync(db, idPeriodo, tx) == 1;

    /// <summary>¿Existe el período? (estado ≥ 0).</summary>
    internal static async Task<bool> ExisteAsync(SqlConnection db,
                                                 SqlTransaction? tx, int idPeriodo)
        => await PeriodoNominaCandado.ObtenerEstadoAsync(db, tx, idPeriodo) >= 0;

    /// <summary>¿El período tiene el candado puesto? (lectura sin transacción).</summary>
    internal static async Task<bool> TieneBloqueoAsync(SqlConnection db, int idPeriodo)
        => await PeriodoNominaCandado.LeerBloqueadoAsync(db, idPeriodo) > 0;

    /// <summary>
    /// Rounds ties away from zero, so 2.345 becomes 2.35 and -2.345 becomes -2.35, where
    /// Math.Round's default banker's rounding would give 2.34.
    /// </summary>
    /// <summary>Periodo en curso: hoy cae entre su inicio y su fin.</summary>
    internal static async Task<bool> EstaVigenteAsync(SqlConnection db, int idPeriodo)
    {
        var (inicio, fin, _) = await Datos.PrenominaDatos.FechasPeriodoAsync(db, idPeriodo);
        return DateTime.Today >= inicio.Date && DateTime.Today <= fin.Date;
    }

    /// <summary>Periodo pagado: ya tiene recibos timbrados.</summary>
    internal static async Task<bool> EstaPagadoAsync(SqlConnection db, int idPeriodo)
        => await Datos.CfdiTimbradoDatos.TimbradosDelPeriodoAsync(db, idPeriodo) > 0;

    /// <summary>Periodo de nómina que corresponde a un cierre (número, ejercicio y fecha); 0 si ninguno.</summary>
    internal static Task<int> ResolverActivoAsync(SqlConnection db, int numero, int ejercicio, DateTime fecha, int? idTipoPeriodo)
        => Datos.PrenominaDatos.PeriodoDeCierreAsync(db, numero, ejercicio, fecha, idTipoPeriodo);

    internal static decimal Redondear(decimal v) =>
        Math.Round(v, 2, MidpointRounding.AwayFromZero);

    /// <summary>Prepara el período para una mutación:
    /// 0 ⇒ se puede mutar; cualquier otro valor es el estado que lo impide.</summary>
    internal static async Task<int> AsegurarMutableAsync(SqlConnection db, int idPeriodo,
                                                         SqlTransaction? tx = null)
    {
        // When the lock is skipped for this period, the period counts as mutable at once and
        // nothing is acquired, so nothing needs releasing.
        if (await PeriodoNominaCandado.OmitirCandadoAsync(db, idPeriodo, tx))
        {
            return 0;
        }

        var bloqueado = await PeriodoNominaCandado.AdquirirAsync(db, idPeriodo, tx);
        // A positive result is the state that blocks the change, and the lock is released so a
        // refused attempt leaves nothing held; zero or a negative value is returned without
        // releasing.
        if (bloqueado > 0)
        {
            await PeriodoNominaCandado.LiberarAsync(db, idPeriodo, tx);
        }

        return bloqueado;
    }
}

/// <summary>
/// Result for one employee: daily wage, year-end bonus owed, paid and pending with its exempt and
/// taxed split, and vacation days and values by seniority, plus the periods used as the basis and
/// free-text notes.
/// </summary>
public sealed class PrestacionEmpleado
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public string Puesto { get; set; } = "";
    public string Nss { get; set; } = "";
    public string Estatus { get; set; } = "";
    public DateTime? Ingreso { get; set; }
    public DateTime? Baja { get; set; }
    public decimal SalarioDiario { get; set; }

    // ── Diagnóstico: qué nóminas está tomando como base ───────────────
    public string FuentePeriodos { get; set; } = "";
    public List<string> Periodos { get; set; } = new();

    public int DiasAnio { get; set; }
    public decimal AguinaldoAnio { get; set; }
    public decimal AguinaldoPagado { get; set; }
    public DateTime? AguinaldoFechaPago { get; set; }
    public decimal AguinaldoPorPagar { get; set; }
    public decimal? AguinaldoDiferencia { get; set; }

    // ── Desglose exento/gravado del aguinaldo ──────────────────────────
    public decimal Exento {get;set;}
    public decimal Gravado {get;set;}

    // ── Vacaciones proporcionales ──────────────────────────────────────
    public DateTime? AntiguedadDesde { get; set; }
    public int AniosCumplidos { get; set; }
    public DateTime? UltimoAniversario { get; set; }
    public DateTime? ProximoAniversario { get; set; }
    public int DiasVacAnioCumplido { get; set; }
    public decimal DiasVacTomados { get; set; }
    public decimal SaldoVac { get; set; }
    public decimal DiasVacProporcional { get; set; }
    public decimal PrimaVacPagada { get; set; }
    public decimal ValorSaldoVac { get; set; }
    public decimal? VacFiniquitoCorresponde { get; set; }
    public decimal? VacFiniquitoPagado { get; set; }
    public decimal? VacFiniquitoDiferencia { get; set; }

    public DateTime? UltimoRecibo { get; set; }
    public List<string> Observaciones { get; set; } = new();
}
