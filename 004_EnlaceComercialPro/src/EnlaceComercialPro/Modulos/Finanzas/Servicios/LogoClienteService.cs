/*
 * LogoClienteService, written from its caller (FinanzasController.Imprimir, Print): the logo of the
 * business entity with an RFC, read from orgBusinessEntity / orgBusinessEntityCFD as the older
 * factura-pdf action reads the issuer's.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Financiero.Modelos;

public static class LogoClienteService
{
    public static Task<string?> ObtenerRutaLogoPorRfcAsync(SqlConnection cn, string rfc)
        => cn.QueryFirstOrDefaultAsync<string?>(@"
            SELECT TOP 1 COALESCE(NULLIF(cfd.LogoEmpresa, ''), NULLIF(be.PathLogo, ''))
            FROM orgBusinessEntity be WITH(NOLOCK)
            LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = be.BusinessEntityID
            WHERE be.BusinessEntityKey = @rfc", new { rfc });
}
