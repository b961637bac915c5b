/*
 * Piece of the precompiled AdminAvisos view for the dispatcher nsg.DispatchString (selector 1),
 * written from that call: aiwm is the view's static local function TrAv (the short preview of a
 * notice), which can't be called from outside its method, so its body stands here.
 */
namespace AspNetCoreGeneratedDocument
{
    internal sealed partial class Modulos_Plataforma_Views_AdminAvisos
    {
        internal static string aiwm(string? s)
        {
            var t = (s ?? "").Replace("&amp;", "&").Replace("&nbsp;", " ").Trim();
            return t.Length <= 40 ? t : t.Substring(0, 40) + "...";
        }
    }
}
