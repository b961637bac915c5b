using System.Reflection;

namespace EnlaceComercialPro.Tests.Soporte;

/// <summary>A test double for any interface: records each call by method name and answers what the test set for that name (else the default of the return type).</summary>
public class Grabadora : DispatchProxy
{
    public List<(string Metodo, object?[] Args)> Llamadas { get; } = new();
    public Dictionary<string, object?> Respuestas { get; } = new();

    public static (T Falso, Grabadora Registro) Crear<T>() where T : class
    {
        var falso = Create<T, Grabadora>();
        return (falso, (Grabadora)(object)falso);
    }

    protected override object? Invoke(MethodInfo? metodo, object?[]? args)
    {
        Llamadas.Add((metodo!.Name, args ?? Array.Empty<object?>()));
        var tipo = metodo.ReturnType;
        Respuestas.TryGetValue(metodo.Name, out var valor);
        if (tipo == typeof(Task)) return Task.CompletedTask;
        if (tipo.IsGenericType && tipo.GetGenericTypeDefinition() == typeof(Task<>))
        {
            var t = tipo.GetGenericArguments()[0];
            valor ??= t.IsValueType ? Activator.CreateInstance(t) : null;
            return typeof(Task).GetMethod(nameof(Task.FromResult))!.MakeGenericMethod(t).Invoke(null, new[] { valor });
        }
        return valor ?? (tipo.IsValueType && tipo != typeof(void) ? Activator.CreateInstance(tipo) : null);
    }
}
