/*
 * The database reads the module SystemController makes on the active company (its
 * empresa-activa banner), written from that caller: whether an object exists (the module's own
 * EsquemaDatos check), the first column of the first row of a statement as text, and the check of
 * the error-log table. That table's name and its CREATE statement are not in the source
 * (TablaErroresSql, compile-only ""), so the check finds no table and only logs it.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class DiagnosticoContextoExtensions
{
    public static Task<bool> ExisteObjetoAsync(IDbConnection conn, string objeto) => conn.ExisteObjetoAsync(objeto);

    public static Task<string?> ObtenerCampoStringAsync(IDbConnection conn, string sql) => conn.ExecuteScalarAsync<string?>(sql);

    public static async Task EnsureErrorLogTableExistsAsync(IDbConnection conn, ILogger logger)
    {
        if (!await conn.ExisteTablaAsync(TablaErroresSql.Nombre))
            logger.LogWarning("La tabla de errores '{Tabla}' no existe en la base de la empresa activa.", TablaErroresSql.Nombre);
    }
}

/// <summary>Compile-only: the error-log table's name is not in the source.</summary>
public static class TablaErroresSql
{
    public static string Nombre => "";
}
