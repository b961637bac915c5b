/*
 * Written from its caller, RecetarioController.Equivalencia (POST api/recetario/{id}/equivalencia): the base
 * unit of an insumo, read from the same dbo.Insumos row that InsertarInsumoAsync and
 * ActualizarInsumoAsync write. A packaging equivalence may not be given for that unit itself.
 */
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class RecetarioDatos
{
    /// <summary>Unidad base del insumo; null cuando el insumo no existe.</summary>
    public static Task<string?> UnidadBaseAsync(System.Data.IDbConnection db, int id) =>
        db.ExecuteScalarAsync<string?>("SELECT Unidad FROM dbo.Insumos WHERE Id=@id", new { id });
}
