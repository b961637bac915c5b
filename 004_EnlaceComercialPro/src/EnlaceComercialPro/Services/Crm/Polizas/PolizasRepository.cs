/*
 * Persists support policies contracted by companies in ECRMP_PolizasSoporte, joined to
 * ECRMP_Empresas for the company name and RFC. Listing filters optionally by status and company
 * and orders by expiry date. Saving updates or inserts depending on IdPoliza. Deletion here
 * removes the row, unlike the plan catalog, which only deactivates.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Polizas;

public class PolizasRepository : IPolizasRepository
{
    private readonly ICrmDbContext _db;
    public PolizasRepository(ICrmDbContext db) { _db = db; }

    public async Task<IEnumerable<PolizaSoporte>> ListarAsync(string? estatus, int? idEmpresa)
    {
        using var c = _db.OpenConnection();
        // The LEFT JOIN keeps policies whose company is missing, with null EmpresaRazon and
        // EmpresaRfc. A null Renovaciones is read as 0.
        return await c.QueryAsync<PolizaSoporte>(@"
                SELECT p.IdPoliza, p.IdEmpresa, p.TipoPoliza, p.HorasTotales, p.HorasConsumidas,
                       p.FechaInicio, p.FechaVencimiento, p.Estatus, p.Notas, p.Nombre,
                       p.TarifaMensual, p.TarifaHoraExtra, p.Cobertura, p.NivelSoporte, p.CicloFacturacion,
                       e.RazonSocial AS EmpresaRazon,
                       e.RFC AS EmpresaRfc,
                       ISNULL(p.Renovaciones, 0) AS Renovaciones
                FROM ECRMP_PolizasSoporte p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresa
                WHERE (@estatus IS NULL OR p.Estatus = @estatus)
                  AND (@idEmpresa IS NULL OR p.IdEmpresa = @idEmpresa)
                ORDER BY p.FechaVencimiento ASC",
            new { estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus, idEmpresa });
    }

    public async Task<PolizaSoporte?> GetAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Returns null when no policy has this id.
        return await c.QueryFirstOrDefaultAsync<PolizaSoporte>(@"
                SELECT p.IdPoliza, p.IdEmpresa, p.TipoPoliza, p.HorasTotales, p.HorasConsumidas,
                       p.FechaInicio, p.FechaVencimiento, p.Estatus, p.Notas, p.Nombre,
                       p.TarifaMensual, p.TarifaHoraExtra, p.Cobertura, p.NivelSoporte, p.CicloFacturacion,
                       e.RazonSocial AS EmpresaRazon,
                       e.RFC AS EmpresaRfc,
                       ISNULL(p.Renovaciones, 0) AS Renovaciones
                FROM ECRMP_PolizasSoporte p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresa
                WHERE p.IdPoliza = @id", new { id });
    }

    public async Task<int> GuardarAsync(PolizaReq req)
    {
        using var c = _db.OpenConnection();
        // Both a null IdPoliza and a non-positive IdPoliza lead to an insert.
        if (req.IdPoliza.HasValue && req.IdPoliza.Value > 0)
        {
            // HorasConsumidas and Renovaciones are not in the SET list, so editing a policy keeps
            // its consumed hours and renewal count.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_PolizasSoporte SET
                        IdEmpresa = @IdEmpresa, TipoPoliza = @TipoPoliza, Nombre = @Nombre,
                        HorasTotales = @HorasTotales, FechaInicio = @FechaInicio,
                        FechaVencimiento = @FechaVencimiento, Estatus = @Estatus, Notas = @Notas,
                        TarifaMensual = @TarifaMensual, TarifaHoraExtra = @TarifaHoraExtra,
                        Cobertura = @Cobertura, NivelSoporte = @NivelSoporte, CicloFacturacion = @CicloFacturacion
                    WHERE IdPoliza = @IdPoliza", req);
            return req.IdPoliza.Value;
        }
        // New policies always start with 0 consumed hours. OUTPUT INSERTED.IdPoliza returns the
        // generated key.
        return await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_PolizasSoporte
                        (IdEmpresa, TipoPoliza, Nombre, HorasTotales, HorasConsumidas, FechaInicio, FechaVencimiento,
                         Estatus, Notas, TarifaMensual, TarifaHoraExtra, Cobertura, NivelSoporte, CicloFacturacion)
                    OUTPUT INSERTED.IdPoliza
                    VALUES (@IdEmpresa, @TipoPoliza, @Nombre, @HorasTotales, 0, @FechaInicio, @FechaVencimiento,
                            @Estatus, @Notas, @TarifaMensual, @TarifaHoraExtra, @Cobertura, @NivelSoporte, @CicloFacturacion)", req);
    }

    public async Task EliminarAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Hard delete: the row is removed permanently.
        await c.ExecuteAsync("DELETE FROM ECRMP_PolizasSoporte WHERE IdPoliza = @id", new { id });
    }
}
