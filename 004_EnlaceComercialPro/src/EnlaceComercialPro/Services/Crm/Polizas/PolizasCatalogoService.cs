/*
 * Reads and writes the catalog of support-policy plans in ECRMP_PolizasCatalogo. Listing can be
 * limited to active plans. Saving inserts or updates depending on IdPlan. Deleting only
 * deactivates a plan, so it stays listed when inactive plans are included.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Polizas;

public class PolizasCatalogoService : IPolizasCatalogoService
{
    private readonly ICrmDbContext _db;
    public PolizasCatalogoService(ICrmDbContext db) { _db = db; }

    public async Task<IEnumerable<PolizaPlanDto>> ListarAsync(bool soloActivos)
    {
        using var c = _db.OpenConnection();
        // With solo = 0 the OR short-circuits the filter and every plan is returned. In both cases
        // active plans come first, then by Orden and Nombre.
        return await c.QueryAsync<PolizaPlanDto>(@"
                SELECT IdPlan, Codigo, Nombre, Descripcion, TipoPoliza, NivelSoporte,
                       HorasIncluidas, TarifaMensual, TarifaHoraExtra, Cobertura,
                       CicloFacturacion, VigenciaMeses, SlaHorasRespuesta, Color, Activo, Orden, FechaCreacion
                FROM ECRMP_PolizasCatalogo
                WHERE (@solo = 0 OR Activo = 1)
                ORDER BY Activo DESC, Orden, Nombre",
            new { solo = soloActivos ? 1 : 0 });
    }

    public async Task<PolizaPlanDto?> GetAsync(int idPlan)
    {
        using var c = _db.OpenConnection();
        // Returns null when no plan has this id.
        return await c.QueryFirstOrDefaultAsync<PolizaPlanDto>(@"
                SELECT IdPlan, Codigo, Nombre, Descripcion, TipoPoliza, NivelSoporte,
                       HorasIncluidas, TarifaMensual, TarifaHoraExtra, Cobertura,
                       CicloFacturacion, VigenciaMeses, SlaHorasRespuesta, Color, Activo, Orden, FechaCreacion
                FROM ECRMP_PolizasCatalogo WHERE IdPlan = @id", new { id = idPlan });
    }

    public async Task<int> GuardarAsync(PolizaPlanDto req)
    {
        using var c = _db.OpenConnection();
        // Any positive IdPlan is treated as an update. Zero or a negative value inserts a new row.
        if (req.IdPlan > 0)
        {
            // FechaCreacion is not written, so an update leaves the stored creation date as it
            // was.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_PolizasCatalogo SET
                        Codigo = @Codigo, Nombre = @Nombre, Descripcion = @Descripcion,
                        TipoPoliza = @TipoPoliza, NivelSoporte = @NivelSoporte,
                        HorasIncluidas = @HorasIncluidas, TarifaMensual = @TarifaMensual,
                        TarifaHoraExtra = @TarifaHoraExtra, Cobertura = @Cobertura,
                        CicloFacturacion = @CicloFacturacion, VigenciaMeses = @VigenciaMeses,
                        SlaHorasRespuesta = @SlaHorasRespuesta, Color = @Color,
                        Activo = @Activo, Orden = @Orden
                    WHERE IdPlan = @IdPlan", req);
            // Returns the caller's id whether or not a row matched it.
            return req.IdPlan;
        }
        // OUTPUT INSERTED.IdPlan returns the identity the database generated for the new row.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_PolizasCatalogo
                    (Codigo, Nombre, Descripcion, TipoPoliza, NivelSoporte, HorasIncluidas,
                     TarifaMensual, TarifaHoraExtra, Cobertura, CicloFacturacion, VigenciaMeses,
                     SlaHorasRespuesta, Color, Activo, Orden)
                OUTPUT INSERTED.IdPlan
                VALUES (@Codigo, @Nombre, @Descripcion, @TipoPoliza, @NivelSoporte, @HorasIncluidas,
                        @TarifaMensual, @TarifaHoraExtra, @Cobertura, @CicloFacturacion, @VigenciaMeses,
                        @SlaHorasRespuesta, @Color, @Activo, @Orden)", req);
    }

    public async Task EliminarAsync(int idPlan)
    {
        using var c = _db.OpenConnection();
        // Soft delete: the row is kept with Activo = 0, so ListarAsync(false) still returns it,
        // sorted after the active plans.
        await c.ExecuteAsync("UPDATE ECRMP_PolizasCatalogo SET Activo = 0 WHERE IdPlan = @id", new { id = idPlan });
    }
}
