/*
 * Finds the support policy and the licenses of the company behind a help desk ticket. Each public
 * method opens its own connection and first runs the shared resolver query to map the ticket to an
 * IdEmpresa through its prospect. Only with that id does it query policies or licenses.
 */
namespace EnlaceComercialPro.Services.Crm.HelpDesk.PolizaLicencia;

using Dapper;
using EnlaceComercialPro.Models.Crm;

public class PolizaLicenciaService : IPolizaLicenciaService
{
    /// <summary>
    /// Connection source; each method opens and disposes one connection per call.
    /// </summary>
    private readonly ICrmDbContext _db;

    // Resolver IdEmpresa vía prospecto del ticket.
    // Match: BusinessEntityID directo O RFC (algunos prospectos no tienen BusinessEntityID seteado).
    private const string SqlResolverEmpresa = @"
            SELECT TOP 1 e.IdEmpresa
            FROM ECRMP_HelpDesk_Tickets t
            INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
            LEFT JOIN ECRMP_Empresas e ON e.BusinessEntityID = p.BusinessEntityID
                                       OR (e.RFC IS NOT NULL AND e.RFC = p.RFC)
            WHERE t.IdTicket = @id AND e.IdEmpresa IS NOT NULL";

    public PolizaLicenciaService(ICrmDbContext db)
    {
        _db = db;
    }

    public async Task<PolizaTicketItem?> ObtenerPolizaActivaPorTicketAsync(int idTicket)
    {
        using var cn = _db.OpenConnection();

        // Null when the ticket doesn't exist or no company matches its prospect, because the WHERE
        // drops the LEFT JOIN rows where no company was found.
        var idEmpresa = await cn.ExecuteScalarAsync<int?>(SqlResolverEmpresa, new { id = idTicket });
        if (!idEmpresa.HasValue) return null;

        // Only ACTIVA policies that haven't expired count; a null FechaVencimiento counts as
        // open-ended. Lower CASE rank wins, then latest expiry: a 'Premium' policy beats a 'GOLD'
        // one, and any unlisted level ranks 5.
        return await cn.QueryFirstOrDefaultAsync<PolizaTicketItem>(@"
                SELECT TOP 1
                    IdPoliza, IdEmpresa, Nombre, TipoPoliza, NivelSoporte,
                    HorasTotales, HorasConsumidas, FechaInicio, FechaVencimiento,
                    Estatus, TarifaHoraExtra, Cobertura
                FROM ECRMP_PolizasSoporte
                WHERE IdEmpresa = @e
                  AND Estatus = 'ACTIVA'
                  AND (FechaVencimiento IS NULL OR FechaVencimiento >= GETDATE())
                ORDER BY
                    CASE NivelSoporte
                        WHEN 'PLATINO' THEN 1
                        WHEN 'Premium' THEN 2
                        WHEN 'GOLD' THEN 3
                        WHEN 'Gold' THEN 4
                        ELSE 5
                    END,
                    FechaVencimiento DESC",
            new { e = idEmpresa.Value });
    }

    public async Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorTicketAsync(int idTicket)
    {
        using var cn = _db.OpenConnection();

        var idEmpresa = await cn.ExecuteScalarAsync<int?>(SqlResolverEmpresa, new { id = idTicket });
        // An empty list, not null, when no company resolves.
        if (!idEmpresa.HasValue) return new List<LicenciaTicketItem>();

        // Every license is returned, whatever its status: VIGENTE first, then PORVENCER, then all
        // others, each group ordered by latest expiry.
        return (await cn.QueryAsync<LicenciaTicketItem>(@"
                SELECT IdLicencia, IdEmpresa, Producto, NumeroSerie, TipoLicencia,
                       Usuarios, FechaVencimiento, Estatus, Notas
                FROM ECRMP_Licencias
                WHERE IdEmpresa = @e
                ORDER BY
                    CASE Estatus WHEN 'VIGENTE' THEN 1 WHEN 'PORVENCER' THEN 2 ELSE 3 END,
                    FechaVencimiento DESC",
            new { e = idEmpresa.Value })).ToList();
    }
}
