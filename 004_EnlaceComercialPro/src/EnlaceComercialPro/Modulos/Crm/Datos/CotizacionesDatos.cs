/*
 * Reads and updates quotes and the per-company map from old product keys to current products.
 * Lookups return null or empty results when nothing matches, and GuardarMapeoAsync writes the map
 * rows that MapeoAsync later reads back.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Acceso a dbo.Cotizaciones y a crm_MapeoProductosViejo.</summary>
public static class CotizacionesDatos
{
    /// <summary>
    /// Shape filled by InfoEnvioAsync; FolioWeb is assumed non-null, while the prospect, email and
    /// name may be missing.
    /// </summary>
    public sealed class InfoEnvio
    {
        public int? IdProspecto { get; set; }
        public string FolioWeb { get; set; } = null!;
        public string? Correo { get; set; }
        public string? Nombre { get; set; }
    }

    /// <summary>
    /// Returns null when no quote has that id.
    /// </summary>
    public static Task<InfoEnvio?> InfoEnvioAsync(IDbConnection db, int idCotizacion) =>
        db.QueryFirstOrDefaultAsync<InfoEnvio>(
            "SELECT IdProspecto, FolioWeb, Correo, Nombre FROM dbo.Cotizaciones WHERE IdCotizacion = @id;",
            new { id = idCotizacion });

    /// <summary>Marca Liberada por pedido cancelado (solo si sigue procesada).</summary>
    public static Task<int> LiberarPorPedidoCanceladoAsync(IDbConnection crm, int idPedido, string empresa) =>
        crm.ExecuteAsync(@"
UPDATE dbo.Cotizaciones SET IdEstatus=11, Comentarios=N'Liberada por pedido cancelado'
WHERE IdPedido=@p AND Empresa=@empresa AND IdEstatus=2;", new { p = idPedido, empresa });

    /// <summary>
    /// Unlike the lookup that ignores company, this one is restricted to the given company and also
    /// returns the stored key description.
    /// </summary>
    public static Task<IEnumerable<MapeoRowDto>> MapeoAsync(
        IDbConnection db, string empresa, string[] claves) => db.QueryAsync<MapeoRowDto>(@"
SELECT m.ClaveVieja, m.ClaveDescripcion, m.ProductId, ISNULL(NULLIF(m.CodigoProducto,N''), p.Codigo) AS Codigo,
       p.Nombre, m.ValidadoPor, m.ValidadoEn
FROM dbo.crm_MapeoProductosViejo m LEFT JOIN dbo.Productos p ON p.IdProducto = m.ProductId
WHERE m.Empresa = @empresa AND m.ClaveVieja IN @lista;", new { empresa, lista = claves });

    /// <summary>
    /// MERGE keys on company plus old key, so saving the same pair again overwrites product, code,
    /// description, validator and the server-time timestamp instead of adding a row; nombre is
    /// stored as ClaveDescripcion.
    /// </summary>
    public static Task GuardarMapeoAsync(IDbConnection db, string empresa, string clave,
        int productId, string codigo, string nombre, string usuario) =>
        db.ExecuteAsync(@"
MERGE dbo.crm_MapeoProductosViejo AS t
USING (SELECT @Empresa AS Empresa, @Clave AS CV) s ON t.Empresa=s.Empresa AND t.ClaveVieja=s.CV
WHEN MATCHED THEN UPDATE SET ProductId=@ProductID, CodigoProducto=@Codigo, ClaveDescripcion=@Nombre,
     ValidadoPor=@Usuario, ValidadoEn=GETDATE()
WHEN NOT MATCHED THEN INSERT (Empresa,ClaveVieja,ProductId,CodigoProducto,ClaveDescripcion,ValidadoPor,ValidadoEn)
     VALUES (@Empresa,@Clave,@ProductID,@Codigo,@Nombre,@Usuario,GETDATE());",
            new { Empresa = empresa, Clave = clave, ProductID = productId, Codigo = codigo, Nombre = nombre, Usuario = usuario });
}
