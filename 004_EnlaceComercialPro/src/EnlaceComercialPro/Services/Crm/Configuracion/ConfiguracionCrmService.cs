/*
 * Reads and maintains the CRM configuration catalogs: pipeline stages, closing reasons, activity
 * templates and the policy plan catalog, plus a count of licenses per product. Each method opens
 * its own connection from the injected context, runs one Dapper statement and disposes the
 * connection when the method ends, so calls share no state and may be made in any order. Save
 * methods update when the id is positive and otherwise insert and return the id the database
 * generated. Delete methods only clear Activo, so the rows stay and list calls can still return
 * them.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Configuracion;

public class ConfiguracionCrmService : IConfiguracionCrmService
{
    /// <summary>
    /// Sole dependency; every method asks it for a fresh open connection rather than holding one.
    /// </summary>
    private readonly ICrmDbContext _db;

    public ConfiguracionCrmService(ICrmDbContext db)
    {
        _db = db;
    }

    // ==================== Etapas ====================

    public async Task<IEnumerable<EtapaCrmDto>> ListarEtapasAsync(bool soloActivas = true)
    {
        using var conn = _db.OpenConnection();
        // The SQL is assembled only from fixed fragments, each ending in a space so the clauses do
        // not run together; for example, soloActivas = false yields "...FROM ECRMP_Etapas ORDER BY
        // Orden, Nombre", which includes inactive stages. Nombre breaks ties between equal Orden
        // values.
        var sql = @"SELECT IdEtapa, Nombre, Probabilidad, Orden, EsGanada, EsPerdida, ColorHex, Activo FROM ECRMP_Etapas "
                   + (soloActivas ? "WHERE Activo = 1 " : "")
                   + "ORDER BY Orden, Nombre";
        return await conn.QueryAsync<EtapaCrmDto>(sql);
    }

    public async Task<int> GuardarEtapaAsync(EtapaCrmDto e)
    {
        using var conn = _db.OpenConnection();
        // A positive IdEtapa means an existing row to overwrite; zero or a negative value takes
        // the insert path below.
        if (e.IdEtapa > 0)
        {
            await conn.ExecuteAsync(@"
                    UPDATE ECRMP_Etapas SET
                        Nombre = @Nombre, Probabilidad = @Probabilidad, Orden = @Orden,
                        EsGanada = @EsGanada, EsPerdida = @EsPerdida, ColorHex = @ColorHex, Activo = @Activo
                    WHERE IdEtapa = @IdEtapa", e);
            // The update writes Activo from the DTO, so saving a stage with Activo = true brings
            // back one that was soft-deleted.
            return e.IdEtapa;
        }
        // IdEtapa is left out of the column list and read back through OUTPUT INSERTED, so the
        // caller learns the id the database assigned in the same round trip.
        return await conn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_Etapas (Nombre, Probabilidad, Orden, EsGanada, EsPerdida, ColorHex, Activo)
                OUTPUT INSERTED.IdEtapa
                VALUES (@Nombre, @Probabilidad, @Orden, @EsGanada, @EsPerdida, @ColorHex, @Activo)", e);
    }

    public async Task EliminarEtapaAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // Soft delete: the stage stays in the table, drops out of the default listing and can
        // still be read with soloActivas = false.
        await conn.ExecuteAsync("UPDATE ECRMP_Etapas SET Activo = 0 WHERE IdEtapa = @id", new { id });
    }

    // ==================== Motivos de cierre ====================

    public async Task<IEnumerable<MotivoCierreDto>> ListarMotivosAsync(string? tipo = null, bool soloActivos = true)
    {
        using var conn = _db.OpenConnection();
        // WHERE 1=1 lets each optional filter begin with AND without tracking whether it is the
        // first; with tipo = "Perdida" and soloActivos = true the text becomes "...WHERE 1=1 AND
        // Activo = 1 AND Tipo = @tipo ORDER BY Tipo, Nombre". Null and empty tipo both skip the
        // type filter.
        var sql = @"SELECT IdMotivo, Nombre, Tipo, Descripcion, Activo FROM ECRMP_MotivosCierre WHERE 1=1 "
                  + (soloActivos ? "AND Activo = 1 " : "")
                  + (string.IsNullOrEmpty(tipo) ? "" : "AND Tipo = @tipo ")
                  + "ORDER BY Tipo, Nombre";
        // The value of tipo always travels as a parameter; it is never concatenated into the SQL
        // text.
        return await conn.QueryAsync<MotivoCierreDto>(sql, new { tipo });
    }

    public async Task<int> GuardarMotivoAsync(MotivoCierreDto m)
    {
        using var conn = _db.OpenConnection();
        // Same split as for stages: a positive IdMotivo updates, otherwise a new row is inserted
        // and its generated id returned.
        if (m.IdMotivo > 0)
        {
            await conn.ExecuteAsync(@"
                    UPDATE ECRMP_MotivosCierre SET
                        Nombre = @Nombre, Tipo = @Tipo, Descripcion = @Descripcion, Activo = @Activo
                    WHERE IdMotivo = @IdMotivo", m);
            return m.IdMotivo;
        }
        return await conn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_MotivosCierre (Nombre, Tipo, Descripcion, Activo)
                OUTPUT INSERTED.IdMotivo
                VALUES (@Nombre, @Tipo, @Descripcion, @Activo)", m);
    }

    public async Task EliminarMotivoAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // Soft delete; the reason stays in the table and is hidden from listings unless
        // soloActivos is false.
        await conn.ExecuteAsync("UPDATE ECRMP_MotivosCierre SET Activo = 0 WHERE IdMotivo = @id",
            new { id });
    }

    // ==================== Plantillas de actividad ====================

    public async Task<IEnumerable<PlantillaActividadDto>> ListarPlantillasActividadAsync(bool soloActivas = true)
    {
        using var conn = _db.OpenConnection();
        // Ordered by Tipo and then Nombre, so templates come back grouped by type.
        var sql = @"SELECT IdPlantilla, Nombre, Tipo, AsuntoSugerido, NotasSugeridas, DiasOffset, DuracionMinutos, Activo FROM ECRMP_PlantillasActividad "
                   + (soloActivas ? "WHERE Activo = 1 " : "")
                   + "ORDER BY Tipo, Nombre";
        return await conn.QueryAsync<PlantillaActividadDto>(sql);
    }

    public async Task<int> GuardarPlantillaActividadAsync(PlantillaActividadDto p)
    {
        using var conn = _db.OpenConnection();
        // A positive IdPlantilla updates every column including Activo; any other value inserts.
        if (p.IdPlantilla > 0)
        {
            await conn.ExecuteAsync(@"
                    UPDATE ECRMP_PlantillasActividad SET
                        Nombre = @Nombre, Tipo = @Tipo, AsuntoSugerido = @AsuntoSugerido,
                        NotasSugeridas = @NotasSugeridas, DiasOffset = @DiasOffset,
                        DuracionMinutos = @DuracionMinutos, Activo = @Activo
                    WHERE IdPlantilla = @IdPlantilla", p);
            return p.IdPlantilla;
        }
        return await conn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_PlantillasActividad (Nombre, Tipo, AsuntoSugerido, NotasSugeridas, DiasOffset, DuracionMinutos, Activo)
                OUTPUT INSERTED.IdPlantilla
                VALUES (@Nombre, @Tipo, @AsuntoSugerido, @NotasSugeridas, @DiasOffset, @DuracionMinutos, @Activo)", p);
    }

    public async Task EliminarPlantillaActividadAsync(int id)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync("UPDATE ECRMP_PlantillasActividad SET Activo = 0 WHERE IdPlantilla = @id",
            new { id });
    }

    // ==================== Catálogo pólizas (tabla ECRMP_PolizasCatalogo) ====================

    public async Task<IEnumerable<TipoPolizaDto>> ListarTiposPolizaAsync(bool soloActivos = true)
    {
        using var conn = _db.OpenConnection();
        // Plans sort by their explicit Orden with Nombre as tie-breaker; inactive plans appear
        // only when soloActivos is false.
        var sql = @"SELECT IdPlan, Codigo, Nombre, Descripcion, TipoPoliza, NivelSoporte, HorasIncluidas, TarifaMensual, TarifaHoraExtra, Cobertura, CicloFacturacion, VigenciaMeses, SlaHorasRespuesta, Color, Activo, Orden FROM ECRMP_PolizasCatalogo "
                   + (soloActivos ? "WHERE Activo = 1 " : "")
                   + "ORDER BY Orden, Nombre";
        return await conn.QueryAsync<TipoPolizaDto>(sql);
    }

    public async Task<int> GuardarTipoPolizaAsync(TipoPolizaDto t)
    {
        using var conn = _db.OpenConnection();
        // A positive IdPlan overwrites all fifteen editable columns; otherwise the plan is
        // inserted and the IdPlan from OUTPUT INSERTED is returned.
        if (t.IdPlan > 0)
        {
            await conn.ExecuteAsync(@"
                    UPDATE ECRMP_PolizasCatalogo SET
                        Codigo = @Codigo, Nombre = @Nombre, Descripcion = @Descripcion,
                        TipoPoliza = @TipoPoliza, NivelSoporte = @NivelSoporte,
                        HorasIncluidas = @HorasIncluidas, TarifaMensual = @TarifaMensual,
                        TarifaHoraExtra = @TarifaHoraExtra, Cobertura = @Cobertura,
                        CicloFacturacion = @CicloFacturacion, VigenciaMeses = @VigenciaMeses,
                        SlaHorasRespuesta = @SlaHorasRespuesta, Color = @Color,
                        Activo = @Activo, Orden = @Orden
                    WHERE IdPlan = @IdPlan", t);
            return t.IdPlan;
        }
        return await conn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_PolizasCatalogo
                    (Codigo, Nombre, Descripcion, TipoPoliza, NivelSoporte, HorasIncluidas,
                     TarifaMensual, TarifaHoraExtra, Cobertura, CicloFacturacion, VigenciaMeses,
                     SlaHorasRespuesta, Color, Activo, Orden)
                OUTPUT INSERTED.IdPlan
                VALUES (@Codigo, @Nombre, @Descripcion, @TipoPoliza, @NivelSoporte, @HorasIncluidas,
                        @TarifaMensual, @TarifaHoraExtra, @Cobertura, @CicloFacturacion, @VigenciaMeses,
                        @SlaHorasRespuesta, @Color, @Activo, @Orden)", t);
    }

    public async Task EliminarTipoPolizaAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // Soft-delete
        await conn.ExecuteAsync("UPDATE ECRMP_PolizasCatalogo SET Activo = 0 WHERE IdPlan = @id", new { id });
    }

    public async Task<IEnumerable<ProductoLicenciaItem>> ListarProductosLicenciaAsync()
    {
        using var conn = _db.OpenConnection();
        // Returns one row per distinct Producto with its license count, ignoring null products and
        // those made only of spaces, which LTRIM(RTRIM()) reduces to ''; for example, rows "A",
        // "A", "B" and "  " give (A, 2) and (B, 1).
        return await conn.QueryAsync<ProductoLicenciaItem>(@"
                SELECT Producto, COUNT(*) AS Cantidad
                FROM ECRMP_Licencias
                WHERE Producto IS NOT NULL AND LTRIM(RTRIM(Producto)) <> ''
                GROUP BY Producto
                ORDER BY Producto");
    }
}
