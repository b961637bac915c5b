/*
 * Piece of the precompiled Usuarios/Index view for the dispatcher Despacho.TextoDeObjeto (default arm), written
 * from that call. The view holds no helper that turns a value into text, and nothing shows what
 * akgb does: compile-only, it answers "".
 */
namespace AspNetCoreGeneratedDocument
{
    internal sealed partial class Modulos_Plataforma_Views_Usuarios_Index
    {
        internal static string akgb(object a) => "";
    }
}
