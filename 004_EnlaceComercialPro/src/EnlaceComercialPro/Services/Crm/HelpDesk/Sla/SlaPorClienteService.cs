/*
 * Computes response and resolution minute targets for a ticket or prospect. Each public method
 * opens one connection and looks up the matched company and its best active support policy level.
 * It then hands both to ResolverAsync on that same connection. ResolverAsync tries company rules,
 * then policy-level rules, then global rules for the given priority, and falls back to fixed
 * values from DefRespuesta and DefResolucion. The returned label records which tier supplied the
 * numbers.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Sla;

/// <summary>
/// Genera un objetivo SLA para un ticket o prospecto con esta jerarquia:
/// EMPRESA-especifica &gt; POLIZA-nivel &gt; GLOBAL &gt; default hardcoded.
///
/// Resuelve el cliente via el BusinessEntityID o el RFC del prospecto o ticket.
/// </summary>
public class SlaPorClienteService : ISlaPorClienteService
{
    private readonly ICrmDbContext _db;
    public SlaPorClienteService(ICrmDbContext db) { _db = db; }

    public async Task<SlaCalculado> CalcularPorTicketAsync(int idTicket, string prioridad)
    {
        // The connection stays open until the method returns, so the lookup and every rule query
        // in ResolverAsync run on it.
        using var c = _db.OpenConnection();

        // The LEFT JOIN keeps the row when no company matches the prospect's BusinessEntityID or
        // RFC, and IdEmpresa and NivelSoporte then come back null. The subquery picks one active,
        // unexpired policy, ranked by the CASE order, with unlisted levels last.
        var ctx = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1
                    e.IdEmpresa,
                    (SELECT TOP 1 NivelSoporte FROM ECRMP_PolizasSoporte
                     WHERE IdEmpresa = e.IdEmpresa
                       AND Estatus = 'ACTIVA'
                       AND (FechaVencimiento IS NULL OR FechaVencimiento >= GETDATE())
                     ORDER BY
                        CASE NivelSoporte WHEN 'PLATINO' THEN 1 WHEN 'Premium' THEN 2 WHEN 'GOLD' THEN 3 WHEN 'Gold' THEN 4 ELSE 5 END) AS NivelSoporte
                FROM ECRMP_HelpDesk_Tickets t
                INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                LEFT JOIN ECRMP_Empresas e ON e.BusinessEntityID = p.BusinessEntityID OR (e.RFC IS NOT NULL AND e.RFC = p.RFC)
                WHERE t.IdTicket = @id", new { id = idTicket });

        // A missing ticket yields a null ctx, so both arguments are null and resolution starts at
        // the global tier.
        return await ResolverAsync(c, (int?)ctx?.IdEmpresa, (string?)ctx?.NivelSoporte, prioridad);
    }

    public async Task<SlaCalculado> CalcularPorProspectoAsync(int idProspecto, string prioridad)
    {
        using var c = _db.OpenConnection();

        // Same lookup as for tickets, but it starts directly from the prospect row without the
        // ticket join.
        var ctx = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1
                    e.IdEmpresa,
                    (SELECT TOP 1 NivelSoporte FROM ECRMP_PolizasSoporte
                     WHERE IdEmpresa = e.IdEmpresa
                       AND Estatus = 'ACTIVA'
                       AND (FechaVencimiento IS NULL OR FechaVencimiento >= GETDATE())
                     ORDER BY
                        CASE NivelSoporte WHEN 'PLATINO' THEN 1 WHEN 'Premium' THEN 2 WHEN 'GOLD' THEN 3 WHEN 'Gold' THEN 4 ELSE 5 END) AS NivelSoporte
                FROM ECRMP_Prospectos p
                LEFT JOIN ECRMP_Empresas e ON e.BusinessEntityID = p.BusinessEntityID OR (e.RFC IS NOT NULL AND e.RFC = p.RFC)
                WHERE p.IdProspecto = @id", new { id = idProspecto });

        return await ResolverAsync(c, (int?)ctx?.IdEmpresa, (string?)ctx?.NivelSoporte, prioridad);
    }

    /// <summary>
    /// Returns at the first tier that has a match. A tier is skipped when its key is absent, such
    /// as no company id or a blank policy level. Within a tier, the active rule with the lowest
    /// Orden for this priority wins.
    /// </summary>
    private async Task<SlaCalculado> ResolverAsync(IDbConnection c,
        int? idEmpresa, string? nivelPoliza, string prioridad)
    {
        // 1. EMPRESA
        if (idEmpresa.HasValue)
        {
            var empresa = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT TOP 1 MinutosRespuesta, MinutosResolucion, Nombre
                    FROM ECRMP_SlaReglas
                    WHERE Activa = 1 AND Alcance = 'EMPRESA' AND IdEmpresa = @e AND Prioridad = @p
                    ORDER BY Orden", new { e = idEmpresa.Value, p = prioridad });

            if (empresa != null)
            {
                // The label prefix names the tier, for example "EMPRESA:" followed by the rule's
                // Nombre.
                return new SlaCalculado((int)empresa.MinutosRespuesta, (int)empresa.MinutosResolucion, "EMPRESA:" + (string)empresa.Nombre);
            }
        }

        // 2. POLIZA-NIVEL
        if (!string.IsNullOrWhiteSpace(nivelPoliza))
        {
            // The level string chosen by the policy subquery is matched against NivelSoporte on
            // the rules, together with the priority.
            var poliza = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT TOP 1 MinutosRespuesta, MinutosResolucion, Nombre
                    FROM ECRMP_SlaReglas
                    WHERE Activa = 1 AND Alcance = 'POLIZA_NIVEL' AND NivelSoporte = @n AND Prioridad = @p
                    ORDER BY Orden", new { n = nivelPoliza, p = prioridad });

            if (poliza != null)
            {
                return new SlaCalculado((int)poliza.MinutosRespuesta, (int)poliza.MinutosResolucion, "POLIZA:" + (string)poliza.Nombre);
            }
        }

        // 3. GLOBAL
        var global = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1 MinutosRespuesta, MinutosResolucion, Nombre
                FROM ECRMP_SlaReglas
                WHERE Activa = 1 AND Alcance = 'GLOBAL' AND Prioridad = @p
                ORDER BY Orden", new { p = prioridad });

        // If no active global rule exists for this priority, the hardcoded defaults below apply.
        if (global != null)
        {
            return new SlaCalculado((int)global.MinutosRespuesta, (int)global.MinutosResolucion, "GLOBAL:" + (string)global.Nombre);
        }

        // 4. HARDCODED
        return new SlaCalculado(
            DefRespuesta(prioridad),
            DefResolucion(prioridad),
            "DEFAULT_HARDCODED");
    }

    /// <summary>
    /// Fallback response minutes. Matching is exact and case-sensitive, so "ALTA" gives 240 while
    /// "alta" or any other text gets 1440 (one day).
    /// </summary>
    private static int DefRespuesta(string p) => p switch
    {
        "CRITICA" => 60,
        "ALTA"    => 240,
        "MEDIA"   => 720,
        _         => 1440
    };

    /// <summary>
    /// Fallback resolution minutes: "CRITICA" gives 240 (four hours), "MEDIA" gives 2880 (two
    /// days), and anything unmatched gives 7200 (five days).
    /// </summary>
    private static int DefResolucion(string p) => p switch
    {
        "CRITICA" => 240,
        "ALTA"    => 720,
        "MEDIA"   => 2880,
        _         => 7200
    };
}
