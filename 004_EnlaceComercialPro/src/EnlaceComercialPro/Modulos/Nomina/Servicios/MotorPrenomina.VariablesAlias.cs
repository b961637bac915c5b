/*
 * Builds pre-payroll entries for one period by evaluating ALIAS variable formulas per movement. It
 * first loads concept sets, the variable catalog, per-movement amounts and cached contribution
 * values into dictionaries. Then, for each movement, a shared FiscalRowContext carries these to
 * FormulaEvaluator. Failed or eliminated evaluations are logged through AgregarError. Non-zero
 * rounded results are inserted in one batch.
 */
using System.Data;
using System.Text.RegularExpressions;
using Microsoft.Data.SqlClient;
using Dapper;
using QuareNo.Motor;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    public sealed partial class MotorPrenomina
    {
        /// <summary>
        /// Every read and the final insert run on the given connection and optional transaction.
        /// </summary>
        public async Task EjecutarAsync(SqlConnection db, SqlTransaction? tx, int idPeriodo, int mes, int ejercicio)
        {
            // Conjuntos
            var conjuntos = await PreNominaLegacySql.GetConjuntosAsync(db, tx);
            // Set type → member concepts, each with a one-character sign taken from Sg.
            var miembroPorTipo = new Dictionary<int, List<(int IdConj, char Sg)>>();
            foreach (var r in conjuntos)
            {
                int tp = (int)r.Tipo; string s = (string?)r.Sg ?? "";
                // An empty or null Sg defaults to '-'.
                char ch = s.Length > 0 ? s[0] : '-';
                if (!miembroPorTipo.TryGetValue(tp, out var lst)) { lst = new(); miembroPorTipo[tp] = lst; }
                lst.Add(((int)r.IdCpt, ch));
            }
            // Codigos objetivo para atajos
            var objetivo = new HashSet<(string Alias, int IdCpt)> {
                    ("@FINIQUITO", 3055), ("@FINIQUITO", 4070), ("@IMSS_PATRONAL", 5698), ("@IMSS_PATRONAL", 5679) };

            // Catálogo de variables
            var vars = await PreNominaLegacySql.GetVariablesAsync(db, tx);
            // Only variables whose (Alias, IdCpt) pair is in the target set pass, with trimmed
            // names.
            var varsTx = vars.Where(r => objetivo.Contains(((string)r.Alias, (int)r.IdCpt)))
                .Select(r => (IdVar: (int)r.IdCpt, Nom: ((string?)r.Nom ?? "").Trim()));
            // The match is case-insensitive. Each surviving name is later evaluated as a formula.
            var aliasVar = varsTx.Where(x => x.Nom.IndexOf("ALIAS", StringComparison.OrdinalIgnoreCase) >= 0).ToList();
            // Returns before any further query runs, so nothing is inserted.
            if (aliasVar.Count == 0) return;   // No hay variable ALIAS; PreNomina queda vacía.

            // IdVarAlias → lista de IdCpt (sin duplicados)
            List<int> idVarAlias = aliasVar.SelectMany(x => System.Text.RegularExpressions.Regex
                .Matches(x.Nom, @"\(@?(\d+)\)", RegexOptions.IgnoreCase).Select(mm => int.Parse(mm.Groups[1].Value))).Distinct().ToList();

            // Caché de importes por movimiento: IdMov → IdCpt → [_, gra, ex, cal, gpo, cant]
            var varVals = new Dictionary<int, Dictionary<int, decimal[]>>();
            var varRows = await PreNominaLegacySql.GetPersonalMovimientosAsync(db, tx, idPeriodo);
            foreach (var r in varRows)
            {
                int idVar = (int)r.IdVar; int idCpt = (int)r.IdCpt;
                if (!varVals.TryGetValue(idVar, out var porCpt)) { porCpt = new(); varVals[idVar] = porCpt; }
                // Slot 0 is never filled and stays zero. Slots 1–5 hold gravado, exento, calculo,
                // grupo and cantidad.
                var d = new decimal[6];
                d[5] = Convert.ToDecimal(r.Cantidad); d[1] = Convert.ToDecimal(r.Gravado);
                d[2] = Convert.ToDecimal(r.Exento); d[3] = Convert.ToDecimal(r.Calculo); d[4] = Convert.ToDecimal(r.Grupo);
                // A repeated key pair keeps only the last row.
                porCpt[idCpt] = d;
            }

            // For example, mes = 3 gives 29·3+1 = 88.
            int claveMes = 1 * (29 * mes + 1);

            // Caché de cotizaciones por movimiento
            var cotCache = new Dictionary<int, Dictionary<int, decimal>>();
            // Skips the query when the formulas reference no ids.
            if (idVarAlias.Count > 0)
            {
                var cotRows = await PreNominaLegacySql.ReadVarCachedAsync(db, tx, ejercicio, idVarAlias, claveMes);
                foreach (var r in cotRows)
                {
                    int idVar = (int)r.IdVar, m = (int)r.Tipo; decimal val = Convert.ToDecimal(r.Valor);
                    if (!cotCache.TryGetValue(idVar, out var byMes)) { byMes = new(); cotCache[idVar] = byMes; }
                    // A later row with the same IdVar and Tipo overwrites the earlier value.
                    byMes[m] = val;
                }
            }

            // Catálogo de conceptos
            var cptRows = await PreNominaLegacySql.GetConceptoNomenclaturesAsync(db, tx);
            // ToDictionary throws if a concept id appears twice.
            var cptNom = cptRows.ToDictionary(r => r.Item1, r => r.Item2);

            var papeletas = new List<object>();

            foreach (var (idMov, cache) in varVals)
            {
                // One context per movement, reused for every ALIAS formula.
                var ctxFn = new FiscalRowContext
                {
                    MiembroPorTipo = miembroPorTipo,
                    MovCache = cache,
                    VarCache = cotCache.GetValueOrDefault(idMov)   // puede ser null si no hay variables
                };
                foreach (var reg in aliasVar)
                {
                    int idCpt = reg.IdVar;
                    // The flags are reset before each formula because the context is shared, so a
                    // previous elimination cannot leak into this result.
                    ctxFn.CncEnElim = false;
                    ctxFn.ConceptoElimino = null;
                    if (!FormulaEvaluator.TryEval(reg.Nom, ctxFn, out var val))
                    { AgregarError(cptNom.GetValueOrDefault(idCpt, $"Id:{idCpt}"), "Fórmula ALIAS sin evaluar"); continue; }
                    if (ctxFn.CncEnElim)
                    { AgregarError(cptNom.GetValueOrDefault(idCpt, $"Id:{idCpt}"), ctxFn.ConceptoElimino); continue; }
                    // Math.Round defaults to banker's rounding, so 2.345 becomes 2.34 and 2.355
                    // becomes 2.36.
                    decimal v = Math.Round(val, 2);
                    if (v != 0m) papeletas.Add(new { p = idPeriodo, e = idMov, c = idCpt, i = v });
                }
            }
            // All entries go in a single call, and only when at least one exists.
            if (papeletas.Count > 0) await PreNominaLegacySql.InsertPreNominaAsync(db, tx, papeletas);
        }
    }
}
