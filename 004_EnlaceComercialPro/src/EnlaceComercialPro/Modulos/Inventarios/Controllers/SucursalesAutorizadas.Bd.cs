/*
 * The part of SucursalesAutorizadas that reads a user's branch ids, with the query the older
 * AlmacenController runs for the same check. Written from its caller (InventarioController.cs).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public static partial class SucursalesAutorizadas
{
    private static async Task<IEnumerable<int>> ObtenerSucursalesAutorizadasDesdeBDAsync(string cs, int userId)
    {
        await using var db = new SqlConnection(cs);
        await db.OpenAsync();
        return (await db.QueryAsync<int>(
            "SELECT SucursalId FROM POS_UsuariosSucursales WHERE IdUsuario = @uid",
            new { uid = userId })).ToList();
    }
}
