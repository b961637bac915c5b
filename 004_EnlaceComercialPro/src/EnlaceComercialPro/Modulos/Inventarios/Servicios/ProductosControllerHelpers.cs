/*
 * The data steps of the volume-tier preview and the warehouse-scoped id search
 * (ProductosSDKController.EscalasVolumen.cs), written from their callers.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ProductosControllerHelpers
{
    /// <summary>
    /// The tiers the product has now, against which the submitted ones are previewed; nothing is
    /// written. <c>null</c> if the product doesn't exist or is deleted.
    /// </summary>
    public static async Task<List<EscalaVolumenPrevia>?> SimularEscalasAsync(string cs, long id, IReadOnlyList<EscalaVolumenValores> escalas)
    {
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        if (await ProductosEdicionDatos.ProductoVivoAsync(db, id, null) == 0)
            return null;
        return (await db.QueryAsync<EscalaVolumenPrevia>(
            "SELECT VolumenHasta AS Vu, VolumenPrecio AS Price FROM orgProductVolumeSalePrice WHERE ProductId = @id ORDER BY VolumenHasta",
            new { id })).ToList();
    }

    public static Task<IEnumerable<long>> BuscarSkusDisponiblesBodegasAsync(string cs, string? q, string? categoria,
        int? tipoId, bool conStock, int filtrar, List<int> deps) =>
        ProductosConsultasDatos.IdsFiltradosAsync(cs, q, categoria, tipoId, conStock, filtrar, deps);
}
