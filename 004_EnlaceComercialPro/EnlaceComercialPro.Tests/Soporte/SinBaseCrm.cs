using System.Reflection;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Tests.Soporte;

/// <summary>An ICrmDbContext with no database behind it: every call fails as a missing server would.</summary>
public class SinBaseCrm : DispatchProxy
{
    public static ICrmDbContext Crear() => Create<ICrmDbContext, SinBaseCrm>();

    protected override object? Invoke(MethodInfo? metodo, object?[]? args)
        => throw new InvalidOperationException("Sin base de datos CRM.");
}
