/*
 * Compile-only piece of the precompiled AdminAvisos view for the dispatcher Despacho.DispatchString
 * (selector 1), written from that call. What the hidden-name helper aiwm does is not in the source,
 * so it answers "".
 */
namespace AspNetCoreGeneratedDocument
{
    internal sealed partial class Modulos_Plataforma_Views_AdminAvisos
    {
        internal static string aiwm(string? s) => "";
    }
}
