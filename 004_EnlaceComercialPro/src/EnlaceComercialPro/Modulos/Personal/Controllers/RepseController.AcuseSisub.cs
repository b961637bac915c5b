/*
 * Members of RepseController that the dispatcher Despacho.DispatchString (selector 206) and
 * AccesoModulos name, written from those calls, all compile-only. The first commit holds no
 * RepseController, so nothing shows what the text rule btwv does (Plano, the one text helper here,
 * was written for the pasted folio list): it answers "". The SISUB acknowledgement's PDF layout and
 * where it is kept are not in the source, so the reader and saver read and save nothing.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class RepseController
{
    internal static string btwv(string s) => "";

    internal static (string, string, object) LeerYValidarAcuse(byte[] bytes, string nombre) => ("", "", null!);

    internal static Task<bool> GuardarAcuseAsistenteAsync(SqlConnection cn, object d, byte[] bytes, string nombre, string msg)
        => Task.FromResult(false);
}
