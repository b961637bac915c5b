/*
 * Checks FormulaEvaluator.Eval and TryEval against a fixed context with two variables and one
 * function, covering precedence, short-circuit IF and invalid input.
 */
using QuareNo.Motor.Fiscal;
using Xunit;

namespace QuareNoMotor.Tests;

public class FormulaEvaluatorTests
{
    private sealed class Contexto : IFormulaContext
    {
        /// <summary>
        /// Any other name throws, which is why TryEval("X + 1") reports false and leaves 0.
        /// </summary>
        public decimal ResolveVar(string name) => name switch { "SBC" => 500m, "UMA" => 100m, _ => throw new KeyNotFoundException(name) };

        public bool TryFunc(string name, decimal[] args, out decimal result)
        {
            // Reports success only for DOBLE, so "NOEXISTE(1)" is an unknown function and Eval
            // raises FormulaException.
            result = name == "DOBLE" ? 2 * args[0] : 0m;
            return name == "DOBLE";
        }
    }

    private static readonly Contexto Ctx = new();

    [Fact]
    public void EvaluaFormulaImss()
    {
        // Excedente de E&M: (500 − 300) × 1.1 % = 2.2; ROUND por omisión a 2 decimales; DOBLE viene del contexto.
        Assert.Equal(4.55m, FormulaEvaluator.Eval("IF(SBC > 3*UMA, (SBC - 3*UMA) * 0.011, 0) + ROUND(2.345)", Ctx));
        Assert.Equal(1000m, FormulaEvaluator.Eval("DOBLE(SBC)", Ctx));
    }

    [Fact]
    public void PrecedenciaYOperadores()
    {
        // Worked cases: "1 < 2 < 3" goes left to right (1 < 2 gives 1, then 1 < 3 gives 1).
        // INT(-3.7) = -3 truncates toward zero. ROUND(-2.5, 0) = -3 rounds the midpoint away from
        // zero. Division by zero and an empty formula both give 0.
        Assert.Equal(new[] { 5m, -6m, 1m, 0m, 0m, -3m, -0.7m, -3m, 1m },
            new[] { "10-3-2", "-2*3", "1 < 2 < 3", "5/0", "", "INT(-3.7)", "FRAC(-3.7)", "ROUND(-2.5, 0)", "MAX(1, 0) = 1" }
                .Select(f => FormulaEvaluator.Eval(f, Ctx)).ToArray());
        // IF sólo evalúa la rama elegida: la función desconocida no se llega a llamar.
        Assert.Equal(7m, FormulaEvaluator.Eval("IF(1, 7, NOEXISTE(1))", Ctx));
    }

    [Fact]
    public void FormulasInvalidas()
    {
        foreach (var f in new[] { "2 3", "+1", "MIN()", "NOEXISTE(1)", "(1", "a$b" })
            Assert.Throws<FormulaException>(() => FormulaEvaluator.Eval(f, Ctx));
        Assert.False(FormulaEvaluator.TryEval("X + 1", Ctx, out var v));
        Assert.Equal(0m, v);
    }
}
