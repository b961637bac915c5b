/*
 * Reads help topics and saves or removes them, each method running one Dapper call on a connection
 * the caller supplies and owns.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class AyudaDatos
{
    public static async Task<List<AyudaTema>> TemasAsync(IDbConnection db, string clave)
        => (await db.QueryAsync<AyudaTema>("usp_AyudaTemasPorClave", new { clave })).ToList();

    /// <summary>
    /// Aliases Clave and Titulo so the columns bind to AyudaFila properties, and Id breaks ties
    /// between topics with the same key and Orden.
    /// </summary>
    public static async Task<List<AyudaFila>> TodasAsync(IDbConnection db)
        => (await db.QueryAsync<AyudaFila>("SELECT Id, Clave AS ClaveTema, Titulo AS TituloTema, Orden, Activo FROM dbo.AyudaTema ORDER BY Clave, Orden, Id")).ToList();

    public static async Task<bool> GuardarAsync(IDbConnection db, int id, string clave, string titulo, string contenido, int orden, bool activo)
    {
        var p = new { id, clave, titulo, contenido, orden, activo };
        // A positive id updates and reports whether any row changed, while zero or a negative id
        // inserts and always reports true.
        if (id > 0)
            return await db.ExecuteAsync("usp_AyudaTemaActualizar", p) > 0;
        await db.ExecuteAsync("usp_AyudaTemaInsertar", p);
        return true;
    }

    public static async Task<bool> EliminarAsync(IDbConnection db, int id)
        => await db.ExecuteAsync("usp_AyudaTemaEliminar", new { id }) > 0;
}
