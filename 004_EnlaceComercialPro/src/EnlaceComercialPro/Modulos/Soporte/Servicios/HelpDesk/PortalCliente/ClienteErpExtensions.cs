using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;

// Written from PortalClienteController: the customer's name on the ERP connection, read with the
// query the older contra-recibo code uses for the same column.
public static class ClienteErpExtensions
{
    public static async Task<string?> ObtenerClientePorBEAsync(this string conexion, long be)
    {
        await using var cn = new SqlConnection(conexion);
        return await cn.QueryFirstOrDefaultAsync<string>("SELECT OfficialName FROM orgBusinessEntity WHERE BusinessEntityID = @id", new { id = be });
    }
}
