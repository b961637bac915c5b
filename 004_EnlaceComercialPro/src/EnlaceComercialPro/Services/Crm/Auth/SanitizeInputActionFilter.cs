using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Services.Crm.Auth;

/// <summary>
/// Action filter que sanitiza los strings de los objetos recibidos como
/// argumentos del action antes de que lleguen a él.
///
/// Elimina contenido ejecutable que puede provocar XSS
/// (script tags, event handlers, javascript: URLs, iframe, object).
///
/// Para aplicar a toda la consola: registrar globalmente en Program.cs.
/// Para aplicar a actions concretas: [ServiceFilter(typeof(SanitizeInputActionFilter))].
/// </summary>
public class SanitizeInputActionFilter : IActionFilter
{
    private static readonly Regex RxScript = new(@"<script\b[^>]*>[\s\S]*?</script>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex RxIframe = new(@"<iframe\b[^>]*>[\s\S]*?</iframe>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex RxObject = new(@"<(object|embed|applet)\b[^>]*>[\s\S]*?</\1>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex RxOnAttr = new(@"\s*on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex RxJsHref = new(@"\bjavascript\s*:", RegexOptions.IgnoreCase | RegexOptions.Compiled);

    // Tipos escalares que no se recorren.
    private static readonly HashSet<Type> SafeScalars = new()
    {
        typeof(int), typeof(long), typeof(short), typeof(byte), typeof(bool),
        typeof(decimal), typeof(double), typeof(float),
        typeof(DateTime), typeof(DateTimeOffset), typeof(Guid), typeof(TimeSpan)
    };

    public void OnActionExecuting(ActionExecutingContext context)
    {
        foreach (var arg in context.ActionArguments.ToList())
        {
            if (arg.Value is string s)
                context.ActionArguments[arg.Key] = Sanitize(s);
            else if (arg.Value is not null)
                SanitizeObject(arg.Value);
        }
    }

    public void OnActionExecuted(ActionExecutedContext context) { }

    private static void SanitizeObject(object obj, int depth = 0)
    {
        if (obj == null || depth > 5) return; // evita referencias circulares y recursión infinita

        var type = obj.GetType();
        if (type.IsPrimitive || SafeScalars.Contains(type) || type.IsEnum) return;

        // Procesar todas las propiedades públicas escribibles
        foreach (var prop in type.GetProperties(BindingFlags.Public | BindingFlags.Instance))
        {
            if (!prop.CanRead || !prop.CanWrite || prop.GetIndexParameters().Length > 0) continue;

            if (prop.PropertyType == typeof(string))
            {
                var val = (string?)prop.GetValue(obj);
                if (!string.IsNullOrEmpty(val))
                    prop.SetValue(obj, Sanitize(val));
            }
            else if (!prop.PropertyType.IsPrimitive && !SafeScalars.Contains(prop.PropertyType))
            {
                // Es un objeto anidado — sanitizar recursivamente
                var nested = prop.GetValue(obj);
                if (nested != null) SanitizeObject(nested, depth + 1);
            }
        }
    }

    /// <summary>
    /// Sanitiza una cadena eliminando tags peligrosos y atributos de evento.
    /// No escapa HTML — solo elimina lo que es ejecutable.
    /// </summary>
    public static string Sanitize(string input)
    {
        if (string.IsNullOrEmpty(input)) return input;

        string result = input;
        result = RxScript.Replace(result, "");
        result = RxIframe.Replace(result, "");
        result = RxObject.Replace(result, "");
        result = RxOnAttr.Replace(result, "");
        result = RxJsHref.Replace(result, "blocked:");
        return result;
    }
}
