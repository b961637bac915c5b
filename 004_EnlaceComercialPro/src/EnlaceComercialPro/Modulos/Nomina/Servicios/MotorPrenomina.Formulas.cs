/*
 * What MotorPrenomina.EjecutarAsync (MotorPrenomina.VariablesAlias.cs) and CalcularConceptosPeriodoAsync
 * (MotorPrenomina.ConceptosPrestamo.cs) call and no piece defines, written from those calls: the formula contexts
 * they hand to 003's FormulaEvaluator (FiscalRowContext for the ALIAS variables of a movement,
 * EvalVars for the loan concepts of an employee), the safe evaluation, the error log (the capped
 * warning list of AgregarAviso) and the reads and writes of the loan concepts, whose statements are
 * not in the source (PreNominaLegacySql).
 */
using Dapper;
using Microsoft.Data.SqlClient;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private void AgregarError(string concepto, string? motivo) => AgregarAviso(concepto, motivo);

    private void Bitacora(string concepto, string? motivo) => AgregarAviso(concepto, motivo);

    /// <summary>
    /// Contexto de una fórmula ALIAS sobre un movimiento: ALIAS(n) lee la cotización n del movimiento
    /// (o el cálculo del concepto n) y GRUPO(tipo[, columna]) suma con su signo los conceptos del
    /// conjunto. Lo que no se encuentra deja la fórmula eliminada con su motivo.
    /// </summary>
    private sealed class FiscalRowContext : IFormulaContext
    {
        public Dictionary<int, List<(int IdConj, char Sg)>> MiembroPorTipo = new();
        public Dictionary<int, decimal[]> MovCache = new();
        public Dictionary<int, decimal>? VarCache;
        public bool CncEnElim;
        public string? ConceptoElimino;

        private decimal Eliminar(string motivo)
        {
            CncEnElim = true;
            ConceptoElimino ??= motivo;
            return 0m;
        }

        public decimal ResolveVar(string name) => Eliminar($"variable {name} sin valor");

        public bool TryFunc(string name, decimal[] args, out decimal result)
        {
            result = 0m;
            if (args.Length >= 1 && string.Equals(name, "ALIAS", StringComparison.OrdinalIgnoreCase))
            {
                int id = (int)args[0];
                if (VarCache != null && VarCache.TryGetValue(id, out var v)) result = v;
                else if (MovCache.TryGetValue(id, out var d)) result = d[3];
                else result = Eliminar($"ALIAS({id}) sin valor");
                return true;
            }
            if (args.Length >= 1 && string.Equals(name, "GRUPO", StringComparison.OrdinalIgnoreCase))
            {
                // Columns 1..5: gravado, exento, cálculo, grupo, cantidad; cálculo by default.
                int columna = args.Length >= 2 ? (int)args[1] : 3;
                if (columna is < 1 or > 5) return false;
                foreach (var (idConj, sg) in MiembroPorTipo.GetValueOrDefault((int)args[0]) ?? new())
                    if (MovCache.TryGetValue(idConj, out var d))
                        result += sg == '-' ? -d[columna] : d[columna];
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Variables de las fórmulas de un concepto de préstamo: UMA, sueldo base y bruto, días por pagar,
    /// salario mínimo y los parámetros numéricos de la nómina; CONCEPTO(id[, columna]) lee los montos
    /// del concepto (1..4 los resultados ya evaluados, 5 el capturado). Lo que falta deja la
    /// evaluación incompleta con su motivo.
    /// </summary>
    private sealed class EvalVars : IFormulaContext
    {
        public decimal Uma, SueldoBase, DiasPorPagar, SueldoBruto, Smg;
        public Dictionary<string, decimal> UmaDict = new(StringComparer.OrdinalIgnoreCase);
        public Dictionary<int, decimal[]> MontosPorIdConcepto = new();
        public bool Incompleta;
        public string? MotivoIncompleta;

        internal decimal Falta(string motivo)
        {
            Incompleta = true;
            MotivoIncompleta ??= motivo;
            return 0m;
        }

        public decimal ResolveVar(string name) => name.ToUpperInvariant() switch
        {
            "UMA" => Uma,
            "SUELDOBASE" or "SUELDO_BASE" => SueldoBase,
            "DIASPORPAGAR" or "DIAS_POR_PAGAR" => DiasPorPagar,
            "SUELDOBRUTO" or "SUELDO_BRUTO" => SueldoBruto,
            "SMG" => Smg,
            _ => UmaDict.TryGetValue(name, out var v) ? v : Falta($"variable {name} sin valor"),
        };

        public bool TryFunc(string name, decimal[] args, out decimal result)
        {
            result = 0m;
            if (args.Length < 1 || !string.Equals(name, "CONCEPTO", StringComparison.OrdinalIgnoreCase)) return false;
            int columna = args.Length >= 2 ? (int)args[1] : 5;
            if (columna is < 1 or > 6) return false;
            result = MontosPorIdConcepto.TryGetValue((int)args[0], out var m) ? m[columna] : Falta($"concepto {(int)args[0]} sin monto");
            return true;
        }
    }

    /// <summary>Evalúa una fórmula vacía como 0; una que no se puede evaluar deja la evaluación incompleta.</summary>
    private static decimal EvaluarFormulaSegura(string formula, EvalVars ev)
    {
        if (string.IsNullOrWhiteSpace(formula)) return 0m;
        return FormulaEvaluator.TryEval(formula, ev, out var v) ? v : ev.Falta($"fórmula no evaluable: {formula}");
    }

    private static async Task<IEnumerable<(string, string)>> ObtenerConfiguracionNominaAsync(SqlConnection db, SqlTransaction tx) =>
        await db.QueryAsync<(string, string)>(PreNominaLegacySql.ConfiguracionNomina, transaction: tx);

    private static Task<IEnumerable<dynamic>> ObtenerReglasConceptosAsync(SqlConnection db, SqlTransaction tx) =>
        db.QueryAsync(PreNominaLegacySql.ReglasConceptos, transaction: tx);

    private static Task<IEnumerable<(int, string)>> ObtenerTiposConcepto(SqlConnection db, SqlTransaction tx) =>
        db.QueryAsync<(int, string)>(PreNominaLegacySql.TiposConcepto, transaction: tx);

    private static Task<IEnumerable<int>> ObtenerConceptosOpcionalesAsync(SqlConnection db, SqlTransaction tx) =>
        db.QueryAsync<int>(PreNominaLegacySql.ConceptosOpcionales, transaction: tx);

    private static Task<IEnumerable<dynamic>> ObtenerDetallesPeriodoAsync(SqlConnection db, SqlTransaction tx, int idPeriodo) =>
        db.QueryAsync(PreNominaLegacySql.DetallesPeriodo, new { p = idPeriodo }, tx);

    /// <summary>Inserta los renglones (p, e, c, i1..i4) en una sola llamada.</summary>
    private static Task<int> BulkInsertDetallesAsync(SqlConnection db, SqlTransaction tx, List<object> rows) =>
        db.ExecuteAsync(PreNominaLegacySql.InsertarDetalles, rows, tx);
}
