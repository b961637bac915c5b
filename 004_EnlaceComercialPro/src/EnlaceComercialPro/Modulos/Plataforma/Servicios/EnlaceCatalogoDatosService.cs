/*
 * The curated source catalogue of the report studio (its glossary), written from its caller
 * (EnlaceStudioReportService): lists the sources, reads when the catalogue was last validated and
 * stores a user's annotation of one source. Its statements are in EnlaceCatalogoDatosSql, whose
 * contents are not in the source.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed class EnlaceCatalogoDatosService
{
    private readonly IConnectionStringAccessor _conn;

    public EnlaceCatalogoDatosService(IConnectionStringAccessor conn) => _conn = conn;

    public async Task<List<EnlaceStudioReportService.CatalogoFuente>> ListarAsync(bool soloHabilitadasConDesc)
    {
        using var cn = new SqlConnection(_conn.GetConexionIBC());
        return (await cn.QueryAsync<EnlaceStudioReportService.CatalogoFuente>(
            soloHabilitadasConDesc ? EnlaceCatalogoDatosSql.ListarCurado : EnlaceCatalogoDatosSql.Listar)).ToList();
    }

    public async Task<DateTime?> UltimaValidacionAsync()
    {
        using var cn = new SqlConnection(_conn.GetConexionIBC());
        return await cn.ExecuteScalarAsync<DateTime?>(EnlaceCatalogoDatosSql.UltimaValidacion);
    }

    public async Task<bool> AnotarAsync(string fuente, string? descripcion, bool? habilitado, bool? destacado, int? userId)
    {
        using var cn = new SqlConnection(_conn.GetConexionIBC());
        return await cn.ExecuteAsync(EnlaceCatalogoDatosSql.Anotar,
            new { fuente, descripcion = descripcion?.Trim(), habilitado, destacado, userId }) > 0;
    }
}

/// <summary>Compile-only stand-in: the catalogue's statements are not in the source; every member is "".</summary>
internal static class EnlaceCatalogoDatosSql
{
    internal const string Listar = "";
    internal const string ListarCurado = "";
    internal const string UltimaValidacion = "";
    internal const string Anotar = "";
}
