namespace QuareNo.Motor.Fiscal;

/// <summary>
/// Variables y funciones que el llamador pone a disposición de <see cref="FormulaEvaluator"/>.
/// </summary>
public interface IFormulaContext
{
    decimal ResolveVar(string name);
    bool TryFunc(string name, decimal[] args, out decimal result);
}
