/*
 * Change log of the recipe book, written to the program's audit log (ECP_LogAuditoria) inside the
 * caller's scope when there is one. An import opens a load entry; its closing summary names it.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class RecetarioAudit
{
    const string Insertar = @"INSERT INTO ECP_LogAuditoria (Usuario, Accion, Detalle) VALUES (@u, @a, @d);
SELECT CAST(SCOPE_IDENTITY() AS BIGINT)";

    static async Task<long> EscribirAsync(SqlConnection db, string usuario, string accion, string detalle)
        => await db.QueryUnoAsync<long?>(Insertar, new { u = usuario, a = accion, d = detalle.Length <= 4000 ? detalle : detalle[..4000] }) ?? 0;

    public static Task<long> AbrirCargaAsync(SqlConnection db, string archivo, string usuario)
        => EscribirAsync(db, usuario, "Recetario.Carga", $"Carga de recetario: {archivo}");

    public static async Task<int> RegistrarAsyncContexto(SqlConnection db, ReceUtil.Scope? scope, string entidad, int id,
        string accion, string resumen, string detalle)
        => (int)await EscribirAsync(db, "recetario", $"Recetario.{accion}", $"{entidad} {id}: {resumen} | {detalle}");

    public static async Task<int> RegistrarAsync(SqlConnection db, ReceUtil.Scope? scope, string entidad, int id,
        string resumen, string detalle, long idCarga)
        => (int)await EscribirAsync(db, "recetario", "Recetario.Importar", $"Carga {idCarga} · {entidad} {id}: {resumen} | {detalle}");
}
