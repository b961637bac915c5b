/*
 * Sanitizes CRM controller input: before a covered action runs, it walks every bound argument by
 * reflection and rewrites each readable and writable string property through a fixed chain of
 * regular-expression removals. EsNamespaceCrm decides which controllers are covered.
 * SanitizeObject recurses through collections and nested objects down to a fixed depth, and
 * Sanitize applies the patterns in a set order. Nothing happens after the action runs.
 */
using System.Collections;
using System.Reflection;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Filters;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

public class SanitizeInputActionFilter : IActionFilter
{

    /// <summary>
    /// The lazy match with Singleline spans newlines and stops at the first closing tag, so
    /// "&lt;script&gt;a&lt;/script&gt;ok&lt;script&gt;b&lt;/script&gt;" keeps "ok".
    /// </summary>
    private static readonly Regex RxScript = new Regex(@"<script[^>]*>.*?</script>",
        RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.Compiled);
    private static readonly Regex RxIframe = new Regex(@"<iframe[^>]*>.*?</iframe>",
        RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.Compiled);
    private static readonly Regex RxObject = new Regex(@"<(object|embed|form|meta|link)[^>]*>",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);
    /// <summary>
    /// Removes only the "onclick=" part together with its leading whitespace, so '&lt;b
    /// onclick="x"&gt;' becomes '&lt;b"x"&gt;'.
    /// </summary>
    private static readonly Regex RxOnAttr = new Regex(@"(?:\s|\b)on[a-zA-Z]+\s*=",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);
    private static readonly Regex RxJsHref = new Regex(@"href\s*=\s*(""|')?\s*javascript:",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);

    public void OnActionExecuting(ActionExecutingContext context)
    {
        if (!EsControllerCrm(context)) return;
        foreach (var kv in context.ActionArguments.ToList())
        {
            // An argument that is itself a string is rewritten in place; bound objects are walked.
            if (kv.Value is string s) context.ActionArguments[kv.Key] = Sanitize(s);
            else if (kv.Value != null) SanitizeObject(kv.Value);
        }
    }

    public void OnActionExecuted(ActionExecutedContext context) { }

    internal static bool EsControllerCrm(FilterContext context)
    {
        var ns = (context.ActionDescriptor as ControllerActionDescriptor)?.ControllerTypeInfo.Namespace;
        return EsNamespaceCrm(ns);
    }

    public static bool EsNamespaceCrm(string? ns)
    {
        // Matching is ordinal and case-sensitive, and the last test matches anywhere in the
        // namespace rather than only as a prefix.
        return ns != null &&
               (ns.StartsWith("EnlaceComercialPro.Modulos.Crm.", StringComparison.Ordinal) ||
                ns.StartsWith("SynoBex.Services.", StringComparison.Ordinal) ||
                ns.StartsWith("SynoBex.Filters.", StringComparison.Ordinal) ||
                ns.Contains("CertificacionesController", StringComparison.Ordinal));
    }

    private static readonly HashSet<Type> SafeScalars = new HashSet<Type>
    {
        typeof(int), typeof(long), typeof(short), typeof(byte),
        typeof(bool), typeof(decimal), typeof(double), typeof(float),
        typeof(DateTime), typeof(DateTimeOffset), typeof(Guid), typeof(TimeSpan),
    };

    private static void SanitizeObject(object obj, int depth = 0)
    {
        // A top-level argument starts at depth 0, so objects more than five levels below it are
        // skipped, which also stops recursion on cyclic graphs.
        if (obj == null || depth > 5) return;
        var type = obj.GetType();
        if (type.IsPrimitive || SafeScalars.Contains(type) || type.IsEnum || type == typeof(string)) return;

        // Collection elements that are strings reach the type check above and come back unchanged.
        if (obj is IEnumerable enumerable)
        {
            foreach (var item in enumerable)
            {
                if (item != null) SanitizeObject(item, depth + 1);
            }
            return;
        }

        var props = type.GetProperties(BindingFlags.Public | BindingFlags.Instance);
        foreach (var prop in props)
        {
            // Indexers, read-only and write-only properties are skipped.
            if (prop.GetIndexParameters().Length > 0 || !prop.CanRead || !prop.CanWrite) continue;
            var propType = prop.PropertyType;
            if (propType == typeof(string))
            {
                var val = (string?)prop.GetValue(obj);
                if (!string.IsNullOrEmpty(val)) prop.SetValue(obj, Sanitize(val));
            }
            else if (!propType.IsPrimitive && !SafeScalars.Contains(propType))
            {
                // Nullable scalars such as int? miss SafeScalars, but their boxed value is a
                // primitive, so the recursive call returns at once.
                var child = prop.GetValue(obj);
                if (child != null) SanitizeObject(child, depth + 1);
            }
        }
    }

    public static string Sanitize(string input)
    {
        if (string.IsNullOrEmpty(input)) return input;

        // Order matters: script and iframe blocks are removed with their content first, then
        // standalone tags, then event attributes. Last, javascript: hrefs are replaced with an
        // inert anchor rather than deleted, so "<a href='javascript:go()'>" becomes '<a
        // href="#skip-unsafe-js"go()\'>'.
        var output = input;
        string previous;
        do
        {
            previous = output;
            output = RxScript.Replace(output, "");
            output = RxIframe.Replace(output, "");
            output = RxObject.Replace(output, "");
            output = RxOnAttr.Replace(output, "");
            output = RxJsHref.Replace(output, "href=\"#skip-unsafe-js\"");
        } while (output != previous);
        return output;
    }
}
