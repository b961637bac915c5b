/*
 * Marks a class or method, inherited by subclasses, with a mandatory reason text in Motivo; only
 * one is allowed per target.
 */
namespace EnlaceComercialPro.Filters;

[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
public sealed class OwnershipExemptAttribute : Attribute
{
    public string Motivo { get; }
    public OwnershipExemptAttribute(string motivo) => Motivo = motivo;
}
