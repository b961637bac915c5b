/*
 * Links prospect history rows to company records and returns the total number of rows changed. One
 * update runs for each entry in States, then a prospect-level pass, then a final statement. Every
 * statement gets idProspecto as a parameter, and all of them run on one connection that is
 * disposed at the end.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

using EnlaceComercialPro.Services.Crm;
using Dapper;
public class EmpresaLinkBackfiller : IEmpresaLinkBackfiller
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// For history row h, this picks one company for its prospect. A company can match by
    /// conversion, by source plus entity ID, or by RFC. An RFC match needs a trimmed length of 12
    /// to 13, must not be in the excluded list or all zeros, and must be the only RFC holder with
    /// the same or an unstamped source. Ties rank conversion 0, source/entity 1, RFC 2, then the
    /// lowest IdEmpresa. Example: conversion 7 with an RFC match on 3 picks 7.
    /// </summary>
    private const string CrossApplyLink = @"
                CROSS APPLY (
                    SELECT TOP 1 e.IdEmpresa
                    FROM dbo.ECRMP_Prospectos p
                    JOIN dbo.ECRMP_Empresas e ON (
                        e.IdEmpresa = p.IdEmpresaConvertida
                        OR (p.EmpresaOrigen IS NOT NULL AND e.BusinessEntityID = p.BusinessEntityID AND e.EmpresaOrigen = p.EmpresaOrigen)
                        OR (LEN(LTRIM(RTRIM(ISNULL(p.RFC,'')))) BETWEEN 12 AND 13
                            AND UPPER(LTRIM(RTRIM(p.RFC))) NOT IN ('XAXX010101000','XEXX010101000')
                            AND REPLACE(LTRIM(RTRIM(p.RFC)),'0','') <> ''
                            AND e.RFC = UPPER(LTRIM(RTRIM(p.RFC)))
                            -- [2026-11-13] mismo origen (o sin sello) y ÚNICO candidato por RFC (= vista 125)
                            AND (p.EmpresaOrigen IS NULL OR e.EmpresaOrigen IS NULL OR e.EmpresaOrigen = p.EmpresaOrigen)
                            AND NOT EXISTS (SELECT 1 FROM dbo.ECRMP_Empresas e2
                                             WHERE e2.RFC = e.RFC AND e2.IdEmpresa <> e.IdEmpresa
                                               AND (p.EmpresaOrigen IS NULL OR e2.EmpresaOrigen IS NULL OR e2.EmpresaOrigen = p.EmpresaOrigen))))
                    WHERE p.IdProspecto = h.IdProspecto
                    ORDER BY CASE WHEN e.IdEmpresa = p.IdEmpresaConvertida THEN 0
                                  WHEN p.EmpresaOrigen IS NOT NULL AND e.BusinessEntityID = p.BusinessEntityID AND e.EmpresaOrigen = p.EmpresaOrigen THEN 1
                                  ELSE 2 END, e.IdEmpresa
                ) link";

    public EmpresaLinkBackfiller(ICrmDbContext db)
    {
        _db = db;
    }
    public async Task<int> BackfillAsync(int? idProspecto = null)
    {
        using var c = _db.OpenConnection();
        var total = 0;
        // The fragment refers to alias h, so the text built around it must define h.
        foreach (var state in States)
        {
            var affected = await c.ExecuteAsync(nsj.dltz(27687) + state + nsj.dltz(6668) + CrossApplyLink + nsj.dltz(27689), new { idProspecto });
            total += affected;
        }
        var affectedPro = await c.BackfillProspectoAsync(idProspecto);
        total += affectedPro;
        var affectedBinding = await c.ExecuteAsync(nsj.dltz(27690), new { idProspecto });
        // A row changed in more than one pass is counted once per pass.
        return total + affectedBinding;
    }
    private static readonly string[] States = { nsj.dltz(27683), nsj.dltz(27684), nsj.dltz(27685), nsj.dltz(27686) };
}
