/*
 * Ties a buyer's product code or description to a catalogue product (CES010) for one customer, in
 * the mapping table the order portal learns into (SmaHomologacionPedidos_zalsazo, as
 * PedidosController.GuardarHomologacion writes it). Written from its caller,
 * PedidosController.BuscarSkuPorComprador.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class HomologacionSkuDatos
{
    public sealed record ResultadoHomologacion(bool Ok, string? Error, int ProductID, string? ProductName, string? ProductKey);

    public static async Task<ResultadoHomologacion> HomologSkuAsync(string connectionString, int clienteId,
        string? codigoCliente, string? descripcionCliente, int localProductId)
    {
        await using var db = new SqlConnection(connectionString);
        var producto = await db.QueryFirstOrDefaultAsync<(int Uin, string? ParNum, string? ParNomTec)>(
            "SELECT TOP 1 UIN, ParNum, ParNomTec FROM CES010 WHERE UIN = @Uin;", new { Uin = localProductId });
        if (producto.Uin <= 0)
            return new ResultadoHomologacion(false, "El producto " + localProductId + " no existe en el catálogo.", 0, null, null);

        // Without a buyer code the description is the key the customer's orders carry.
        var clave = string.IsNullOrWhiteSpace(codigoCliente) ? (descripcionCliente ?? "").Trim() : codigoCliente.Trim();
        if (clave.Length > 100) clave = clave[..100];
        await db.ExecuteAsync(@"
IF EXISTS (SELECT 1 FROM dbo.SmaHomologacionPedidos_zalsazo WHERE ClienteId = @C AND CodigoExterno = @Cod)
    UPDATE dbo.SmaHomologacionPedidos_zalsazo SET CodigoInterno = @Uin, DescripcionExterna = @Descripcion
     WHERE ClienteId = @C AND CodigoExterno = @Cod;
ELSE
    INSERT INTO dbo.SmaHomologacionPedidos_zalsazo (CodigoExterno, CodigoInterno, DescripcionExterna, ClienteId)
    VALUES (@Cod, @Uin, @Descripcion, @C);",
            new { C = clienteId, Cod = clave, Uin = producto.Uin, Descripcion = descripcionCliente ?? "" });
        return new ResultadoHomologacion(true, null, producto.Uin, producto.ParNomTec, producto.ParNum);
    }
}
