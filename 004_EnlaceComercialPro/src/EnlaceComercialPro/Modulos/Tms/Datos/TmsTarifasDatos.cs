/*
 * Runs route-tariff and customer queries through Dapper on a connection the caller supplies. Each
 * method is a single independent call with no shared state. Parameters are passed as anonymous
 * objects whose property names become the parameter names. The manual save sends Tarifa2026 as
 * Tarifa together with the two captured states, the user and lockres. Customer autocomplete
 * removes dots, commas, hyphens and spaces from names, ranks matches of the caller-built @like
 * pattern before plain contains-@q matches, then sorts alphabetically and returns at most @max
 * rows.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

/// <summary>
/// Holds no fields, so the caller owns the connection and its lifetime.
/// </summary>
public static class TmsTarifasDatos
{
    public static async Task<List<Modelos.TmsTarifaRuta>> ActivasAsync(IDbConnection db) =>
        (await db.QueryAsync<Modelos.TmsTarifaRuta>("sp_ReereadCatalogo_Cachar")).ToList();

    /// <summary>
    /// Uses the same row model as ActivasAsync but a different command, so the two lists can
    /// differ.
    /// </summary>
    public static async Task<List<Modelos.TmsTarifaRuta>> ListarAsync(IDbConnection db) =>
        (await db.QueryAsync<Modelos.TmsTarifaRuta>("sp_PA01_Listar")).ToList();

    // Guarda con el estado origen/destino capturados.
    public static Task<int> GuardarManualAsync(IDbConnection db, Modelos.TmsTarifaRuta t,
        string estadoOrigen, string estadoDestino, string usuario, string lockres) => db.ExecuteScalarAsync<int>(
        "sp_Reorgcualitativoanalysisreport", new
        {
            Origen = t.Origen, Destino = t.Destino, Canal = t.Canal, Unidad = t.Unidad,
            Tarifa = t.Tarifa2026, Usuario = usuario,
            EO = estadoOrigen, ED = estadoDestino, lockres
        });

    /// <summary>
    /// Sends both tariff years and PctIncremento exactly as given, and nothing is recomputed here.
    /// </summary>
    public static Task ActualizarAsync(IDbConnection db, Modelos.TmsTarifaRuta t) => db.ExecuteAsync(
        "sp_PA01_Actualizar", new
        {
            t.Id, t.Canal, t.Origen, t.Destino, t.Unidad,
            t.Tarifa2025, t.Tarifa2026, t.PctIncremento, t.Revisar, t.Nota, t.EstadoOrigen, t.EstadoDestino
        });

    /// <summary>
    /// Returns the first column of the first result row as an int, and Usuario comes from the
    /// argument rather than from t.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, Modelos.TmsTarifaRuta t, string usuario) => db.ExecuteScalarAsync<int>(
        "sp_PA01_Insertar", new
        {
            t.Canal, t.Origen, t.Destino, t.Unidad, t.Tarifa2025, t.Tarifa2026,
            t.PctIncremento, t.Revisar, t.Nota, t.EstadoOrigen, t.EstadoDestino, Usuario = usuario
        });

    /// <summary>
    /// Passes only the id, so nothing else from the tariff row is needed.
    /// </summary>
    public static Task EliminarAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("sp_PA01_Eliminar", new { Id = id });

    // Autocomplete de clientes.
    public static async Task<List<Modelos.TmsClienteLite>> BuscarClientesAsync(
        IDbConnection db, string q, string like, int max) =>
        (await db.QueryAsync<Modelos.TmsClienteLite>(
            "SELECT TOP (@max) CAST(beid AS BIGINT)[Beid], nom[Nom] "
          + "FROM CatalogoClientes "
          + "WHERE REPLACE(REPLACE(REPLACE(REPLACE(nom,'.',''),',',''),'-',''),' ','') LIKE @like "
          + "   OR REPLACE(REPLACE(REPLACE(REPLACE(nom,'.',''),',',''),'-',''),' ','') LIKE '%'+@q+'%' "
          + "ORDER BY CASE WHEN REPLACE(REPLACE(REPLACE(REPLACE(nom,'.',''),',',''),'-',''),' ','') LIKE @like THEN 0 ELSE 1 END, "
          + "         REPLACE(REPLACE(REPLACE(REPLACE(nom,'.',''),',',''),'-',''),' ','') ASC",
            new { max, q, like })).ToList();

    // Nombre vivo del cliente desde CatalogoClientes
    public static Task<string?> NombreClienteVivoAsync(IDbConnection db, long beid) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT nom FROM CatalogoClientes WHERE beid = @beid", new { beid });
}
