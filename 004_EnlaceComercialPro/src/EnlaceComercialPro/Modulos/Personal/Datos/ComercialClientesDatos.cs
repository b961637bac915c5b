/*
 * Looks up commercial clients: a free-text search on q, and a single client's name by id, which is
 * null when the query finds no row.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class ComercialClientesDatos
{
    public static Task<IEnumerable<object>> BuscarAsync(IDbConnection db, string q)
        => db.QueryAsync<object>(ComercialClientesSql.Buscar, new { q });

    public static Task<string?> NombreAsync(IDbConnection db, int id)
        => db.ExecuteScalarAsync<string?>(ComercialClientesSql.Nombre, new { id });
}
