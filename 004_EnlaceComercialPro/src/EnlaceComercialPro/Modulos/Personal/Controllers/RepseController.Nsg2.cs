/*
 * Members of RepseController that the dispatcher nsg.DispatchString (selector 206) and
 * AccesoModulos name, written from those calls. btwv is the controller's only text-to-text helper,
 * Plano. The SISUB acknowledgement reader and saver: the acknowledgement's PDF layout and where it
 * is kept are not in the source, so they are compile-only (nothing read, nothing saved).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class RepseController
{
    internal static string btwv(string s) => Plano(s);

    internal static (string, string, object) LeerYValidarAcuse(byte[] bytes, string nombre) => ("", "", null!);

    internal static Task<bool> GuardarAcuseAsistenteAsync(SqlConnection cn, object d, byte[] bytes, string nombre, string msg)
        => Task.FromResult(false);
}
