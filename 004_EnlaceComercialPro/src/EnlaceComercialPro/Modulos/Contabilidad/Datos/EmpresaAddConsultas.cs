/*
 * The company lookups the accounting data classes call (AddExploradorDatos,
 * ContabilidadEmpresaPropiaDatos, AuditoriaContableDatos), written from their callers as joins:
 * the own RFC(s) are the owned entities' RFCs in the commercial database (EmpresaPropiaDatos); the
 * document-repository (ADD) metadata database of an RFC is its row in the ADD directory, read with
 * the query the ADD explorer already uses.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

public static class ContabilidadFiscalCatalogoSelectorComun
{
    public static Task<string?> ObtenerRfcPropioAsync(SqlConnection conexion, int selector)
        => EmpresaPropiaDatos.RfcPropioAsync(conexion);

    public static Task<List<string>> ObtenerRfcsPropiosAsync(SqlConnection conexion, int selector)
        => EmpresaPropiaDatos.RfcsPropiosAsync(conexion);
}

public static class NominaCfdiDatos
{
    public static async Task<string> AddDeEmpresaAsync(SqlConnection conn, string rfc)
        => await conn.DbMetaDeRfcAsync(rfc) ?? "";
}

public static class EmpresaAddExtensiones
{
    public static async Task<string> RfcPropioAsync(this SqlConnection cn)
        => await EmpresaPropiaDatos.RfcPropioAsync(cn) ?? "";

    public static Task<string?> DbMetaDeRfcAsync(this SqlConnection cn, string rfc)
        => cn.QueryFirstOrDefaultAsync<string?>(
            "SELECT TOP 1 DB_DocumentsMetadata FROM [DB_Directory].[dbo].[DatabaseDirectory] WHERE RFC = @rfc", new { rfc });
}
