/*
 * The tenant's own RFCs and the check of its derived accounting database, as the agent's
 * controllers read them (ContabilidadAgenteBase): the RFCs of the owned entities in the commercial
 * database (EmpresaPropiaDatos), and the database must be on the tenant's server, online and
 * hold an accounting company's client table. Written from its callers.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class EmpresaEnlazadaApi
{
    public static async Task<List<string>> RfcsPropiosDesdeVistasAsync(string connectionString)
    {
        await using var db = new SqlConnection(connectionString);
        return await EmpresaPropiaDatos.RfcsPropiosAsync(db);
    }

    /// <summary>null when the database can be used; otherwise the reason.</summary>
    public static async Task<string?> VerificarContabDbAsync(HttpContext ctx, string contabDb)
    {
        if (!SynoBex.Modulos.Contabilidad.ContabilidadDbTenant.NombreOk(contabDb))
            return "Nombre de BD de contabilidad inválido.";
        var cs = ctx.RequestServices.GetRequiredService<ICompanyContext>().ConnectionString;
        try
        {
            await using var db = new SqlConnection(cs);
            var existe = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM sys.databases WHERE name = @n AND state_desc = 'ONLINE'", new { n = contabDb });
            if (existe == 0) return $"La BD de contabilidad '{contabDb}' no existe o no está en línea.";
            var tabla = await db.ExecuteScalarAsync<int?>($"SELECT OBJECT_ID('[{contabDb}].dbo.cfacTbClientes')");
            return tabla is null ? $"La BD '{contabDb}' no es una BD de contabilidad." : null;
        }
        catch (SqlException ex)
        {
            return "No se pudo verificar la BD de contabilidad: " + ex.Message;
        }
    }
}
