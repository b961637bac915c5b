/*
 * Written from Despacho.DatosTms.cs (ComprobarIdLargoAsync): whether an id is a purchase order (CatOrdComp, any state, unlike
 * ComprasAddDatos.EsOcVivaAsync) or a goods receipt (dbo.Compras_Recepciones, as the recipe engine
 * reads it).
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class ComprasDesgloseDatos
{
    public static async Task<bool> EsOrdenCompraAsync(IDbConnection db, long id) =>
        await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM CatOrdComp WHERE Id = @id", new { id }) != 0;

    public static async Task<bool> EsRecepcionAsync(IDbConnection db, long id) =>
        await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.Compras_Recepciones WHERE RecepcionID = @id", new { id }) != 0;
}
