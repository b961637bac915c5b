/*
 * Reads and writes plan rows in dbo.PolizasPlanes through connections from ICrmDbContext. Each
 * method opens and disposes its own connection, so calls share no state and need no order. Saving
 * chooses update or insert from IdPlan, and removal only clears Activo.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>
/// CRUD del catálogo de planes de póliza. Tabla: PolizasPlanes.
/// </summary>
public class PolizasCatalogoService : IPolizasCatalogoService
{
    private readonly ICrmDbContext _db;
    public PolizasCatalogoService(ICrmDbContext db) { _db = db; }

    public async Task<IEnumerable<PolizaPlanDto>> ListarAsync(bool soloActivos)
    {
        using var cn = _db.OpenConnection();
        // When soloActivos is false, @solo is 0, so the first condition is true and every row
        // returns; when it is true, @solo is 1 and only rows with Activo = 1 remain.
        return await cn.QueryAsync<PolizaPlanDto>(
            "SELECT IdPlan, IdTipoPoliza, Nombre, Frecuencia, Duracion, DiasMensaje, " +
            "MaAnio1, MaAnio2, MaAnio3, MaAnio4, MaAnio5, " +
            "HorasBolsa, Deposito, Descuento, Activo, FechaMod, UsuarioMod " +
            "FROM dbo.PolizasPlanes " +
            "WHERE (@solo = 0 OR Activo = 1) " +
            "ORDER BY IdTipoPoliza, Nombre",
            new { solo = soloActivos ? 1 : 0 });
    }

    public async Task<PolizaPlanDto?> GetAsync(int idPlan)
    {
        using var cn = _db.OpenConnection();
        // Returns null when no row has that id, and deactivated plans are still found here.
        return await cn.QueryFirstOrDefaultAsync<PolizaPlanDto>(
            "SELECT * FROM dbo.PolizasPlanes WHERE IdPlan = @id", new { id = idPlan });
    }

    /// <summary>Inserta (IdPlan=0 → devuelve el nuevo Id) o actualiza.</summary>
    public async Task<int> GuardarAsync(PolizaPlanDto req)
    {
        using var cn = _db.OpenConnection();
        // Any IdPlan of zero or below falls to the insert branch.
        if (req.IdPlan > 0)
        {
            await cn.ExecuteAsync(@"
                UPDATE dbo.PolizasPlanes SET
                    IdTipoPoliza = @IdTipoPoliza, Nombre = @Nombre, Frecuencia = @Frecuencia,
                    Duracion = @Duracion, DiasMensaje = @DiasMensaje,
                    MaAnio1 = @MaAnio1, MaAnio2 = @MaAnio2, MaAnio3 = @MaAnio3, MaAnio4 = @MaAnio4, MaAnio5 = @MaAnio5,
                    HorasBolsa = @HorasBolsa, Deposito = @Deposito, Descuento = @Descuento,
                    Activo = @Activo, FechaMod = SYSDATETIME(), UsuarioMod = @UsuarioMod
                WHERE IdPlan = @IdPlan",
                req);
            // The affected row count is ignored, so an id with no matching row is still returned
            // unchanged.
            return req.IdPlan;
        }
        else
        {
            // OUTPUT INSERTED.IdPlan makes the insert yield the database-assigned id as its single
            // scalar, and Dapper binds the DTO properties to the parameters by name.
            return await cn.ExecuteScalarAsync<int>(@"
                INSERT INTO dbo.PolizasPlanes
                    (IdTipoPoliza, Nombre, Frecuencia, Duracion, DiasMensaje,
                     MaAnio1, MaAnio2, MaAnio3, MaAnio4, MaAnio5,
                     HorasBolsa, Deposito, Descuento, Activo, FechaMod, UsuarioMod)
                OUTPUT INSERTED.IdPlan
                VALUES (@IdTipoPoliza,@Nombre,@Frecuencia,@Duracion,@DiasMensaje,
                        @MaAnio1,@MaAnio2,@MaAnio3,@MaAnio4,@MaAnio5,
                        @HorasBolsa,@Deposito,@Descuento,@Activo,SYSDATETIME(),@UsuarioMod)",
                req);
        }
    }

    /// <summary>Baja lógica: Activo = 0.</summary>
    public async Task EliminarAsync(int idPlan)
    {
        using var cn = _db.OpenConnection();
        // UsuarioMod is left as it was, and repeating the call on an already inactive plan only
        // refreshes FechaMod.
        await cn.ExecuteAsync(
            "UPDATE dbo.PolizasPlanes SET Activo = 0, FechaMod = SYSDATETIME() WHERE IdPlan = @id",
            new { id = idPlan });
    }
}
