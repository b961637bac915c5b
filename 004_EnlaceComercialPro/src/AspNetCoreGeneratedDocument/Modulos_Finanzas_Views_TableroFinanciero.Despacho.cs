/*
 * Piece of the precompiled TableroFinanciero view for the dispatcher Despacho.TextoDeDecimalNulo (default arm),
 * written from that call: ClaseCrecimiento is the view's static local function GrowthClass (the CSS class of a
 * growth figure; the non-static FormatGrowth captures the page culture and can't be it), which
 * can't be called from outside its method, so its body stands here. Its class names come from the
 * hidden table nsj, so it answers "".
 */
namespace AspNetCoreGeneratedDocument
{
    internal sealed partial class Modulos_Finanzas_Views_TableroFinanciero
    {
        internal static string ClaseCrecimiento(decimal? val)
        {
            if (!val.HasValue) return "";
            return val.Value > 0 ? nsj.dltz(3979) : nsj.dltz(3977);
        }
    }
}
