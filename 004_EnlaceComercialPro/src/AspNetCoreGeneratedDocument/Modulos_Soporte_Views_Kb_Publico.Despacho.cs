/*
 * Compile-only holder for the helpers the dispatchers Despacho.DispatchString (selector 2) and Despacho.TextoDeEntero
 * (default arm) name on the precompiled view Modulos/Soporte/Views/Kb/Publico, written from those
 * calls. That view is not in the repository, no built action asks for it and nothing calls these
 * arms, so what they do is not known: they answer "". It is no view (no RazorCompiledItem).
 */
namespace AspNetCoreGeneratedDocument
{
    internal static class Modulos_Soporte_Views_Kb_Publico
    {
        internal static string alaz(string a) => "";

        internal static string TextoDeEntero(int a) => "";
    }
}
