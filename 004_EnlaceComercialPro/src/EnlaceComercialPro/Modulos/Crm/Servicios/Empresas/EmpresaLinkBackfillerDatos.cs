/*
 * The prospect-level pass of EmpresaLinkBackfiller, written from its caller: a prospect not yet
 * linked to a company gets the company with its source and entity ID (the backfiller's second match
 * rule), one prospect or all of them.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

public static class EmpresaLinkBackfillerDatos
{
    public static Task<int> BackfillProspectoAsync(this IDbConnection c, int? idProspecto)
        => c.ExecuteAsync(@"
                UPDATE p SET p.IdEmpresaConvertida = link.IdEmpresa
                FROM dbo.ECRMP_Prospectos p
                CROSS APPLY (
                    SELECT TOP 1 e.IdEmpresa FROM dbo.ECRMP_Empresas e
                    WHERE p.EmpresaOrigen IS NOT NULL AND e.BusinessEntityID = p.BusinessEntityID AND e.EmpresaOrigen = p.EmpresaOrigen
                    ORDER BY e.IdEmpresa
                ) link
                WHERE p.IdEmpresaConvertida IS NULL AND (@idProspecto IS NULL OR p.IdProspecto = @idProspecto)",
            new { idProspecto });
}
