/*
 * Reads and writes software license records with Dapper, opening a connection per call.
 * ListarAsync and GetAsync share one projection, which adds company name and RFC from
 * ECRMP_Empresas and code, maker and color from the catalog through LEFT JOINs, so a license with
 * no company or catalog entry still appears. The projection defaults null Renovaciones and
 * EsSuscripcion to 0 and lets a null CostoMensual fall back to the catalog's default. GuardarAsync
 * chooses update or insert by IdLicencia. ProximasAVencerAsync returns a smaller projection of
 * active licenses due within a day window.
 */
using Dapper;
using SynoBex.Models.Crm;

namespace SynoBex.Services.Crm.Licencias;

public class LicenciasRepository : ILicenciasRepository
{
    /// <summary>
    /// Only used to open a connection for each call.
    /// </summary>
    private readonly ICrmDbContext _db;

    public LicenciasRepository(ICrmDbContext db)
    {
        _db = db;
    }

    /// <summary>
    /// Blank estatus or texto becomes null, and null idEmpresa also disables its filter. Text
    /// matches Producto, NumeroSerie or the company's RazonSocial. Results sort by FechaVencimiento
    /// ascending, which in SQL Server puts null dates first.
    /// </summary>
    public async Task<IEnumerable<Licencia>> ListarAsync(string? estatus, int? idEmpresa, string? texto)
    {
        using var c = _db.OpenConnection();
        // The stored CostoMensual wins and the catalog default applies only when it is null. A
        // license with null cost on a product whose default is 250 reads 250, while a stored 0
        // stays 0.
        return await c.QueryAsync<Licencia>(@"
                SELECT l.IdLicencia, l.IdEmpresa, l.Producto, l.NumeroSerie, l.TipoLicencia,
                       l.Usuarios, l.FechaAdquisicion, l.FechaVencimiento, l.Estatus,
                       l.RutaCertificado, l.Notas, l.CreadoPor, l.FechaCreacion,
                       ISNULL(l.Renovaciones, 0) AS Renovaciones,
                       l.ValorRenovacionEstimado, l.IdProductoCatalogo,
                       l.Version, l.Alias, l.Instalacion, l.AgenteAsignado,
                       l.CicloFacturacion, l.NombrePersonalizado,
                       ISNULL(l.EsSuscripcion, 0) AS EsSuscripcion,
                       ISNULL(l.CostoMensual, cat.CostoMensualDefault) AS CostoMensual,
                       e.RazonSocial AS EmpresaRazon, e.RFC AS EmpresaRfc,
                       cat.Codigo AS ProductoCodigo, cat.Fabricante AS Fabricante,
                       cat.Color AS Color
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
                LEFT JOIN ECRMP_LicenciasCatalogo cat ON cat.IdProducto = l.IdProductoCatalogo
                WHERE (@estatus IS NULL OR l.Estatus = @estatus)
                  AND (@idEmpresa IS NULL OR l.IdEmpresa = @idEmpresa)
                  AND (@texto IS NULL OR l.Producto LIKE @likeTexto OR l.NumeroSerie LIKE @likeTexto OR e.RazonSocial LIKE @likeTexto)
                ORDER BY l.FechaVencimiento ASC",
            new
            {
                estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                idEmpresa,
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = $"%{texto}%",
            });
    }

    /// <summary>
    /// Uses the same projection as ListarAsync filtered by id, and returns null when the id is
    /// unknown; both select lists need the same columns to map Licencia alike.
    /// </summary>
    public async Task<Licencia?> GetAsync(int id)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<Licencia>(@"
                SELECT l.IdLicencia, l.IdEmpresa, l.Producto, l.NumeroSerie, l.TipoLicencia,
                       l.Usuarios, l.FechaAdquisicion, l.FechaVencimiento, l.Estatus,
                       l.RutaCertificado, l.Notas, l.CreadoPor, l.FechaCreacion,
                       ISNULL(l.Renovaciones, 0) AS Renovaciones,
                       l.ValorRenovacionEstimado, l.IdProductoCatalogo,
                       l.Version, l.Alias, l.Instalacion, l.AgenteAsignado,
                       l.CicloFacturacion, l.NombrePersonalizado,
                       ISNULL(l.EsSuscripcion, 0) AS EsSuscripcion,
                       ISNULL(l.CostoMensual, cat.CostoMensualDefault) AS CostoMensual,
                       e.RazonSocial AS EmpresaRazon, e.RFC AS EmpresaRfc,
                       cat.Codigo AS ProductoCodigo, cat.Fabricante AS Fabricante,
                       cat.Color AS Color
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
                LEFT JOIN ECRMP_LicenciasCatalogo cat ON cat.IdProducto = l.IdProductoCatalogo
                WHERE l.IdLicencia = @id", new { id });
    }

    /// <summary>
    /// IdLicencia is nullable; `is &gt; 0` is false for null, zero or negative, and all three
    /// insert.
    /// </summary>
    public async Task<int> GuardarAsync(LicenciaReq req, string usuario)
    {
        using var c = _db.OpenConnection();
        if (req.IdLicencia is > 0)
        {
            // Binds req directly. CreadoPor, FechaCreacion, Renovaciones, RutaCertificado and
            // NombrePersonalizado are not written. Saving a null CostoMensual makes later reads
            // show the catalog default.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_Licencias SET
                        IdEmpresa = @IdEmpresa, IdProductoCatalogo = @IdProductoCatalogo,
                        Producto = @Producto, NumeroSerie = @NumeroSerie, Version = @Version,
                        Alias = @Alias, TipoLicencia = @TipoLicencia, Instalacion = @Instalacion,
                        Usuarios = @Usuarios, AgenteAsignado = @AgenteAsignado,
                        FechaAdquisicion = @FechaAdquisicion, FechaVencimiento = @FechaVencimiento,
                        CostoMensual = @CostoMensual, CicloFacturacion = @CicloFacturacion,
                        ValorRenovacionEstimado = @ValorRenovacionEstimado,
                        EsSuscripcion = @EsSuscripcion,
                        Estatus = @Estatus, Notas = @Notas
                    WHERE IdLicencia = @IdLicencia", req);
            // Returns the given id even when no row matched.
            return req.IdLicencia.Value;
        }
        else
        {
            // The insert adds usuario as CreadoPor and returns the new IdLicencia through OUTPUT
            // INSERTED.
            return await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_Licencias
                        (IdEmpresa, IdProductoCatalogo, Producto, NumeroSerie, Version, Alias,
                         TipoLicencia, Instalacion, Usuarios, AgenteAsignado,
                         FechaAdquisicion, FechaVencimiento,
                         CostoMensual, CicloFacturacion, ValorRenovacionEstimado, EsSuscripcion,
                         Estatus, Notas, CreadoPor)
                    OUTPUT INSERTED.IdLicencia
                    VALUES (@IdEmpresa, @IdProductoCatalogo, @Producto, @NumeroSerie, @Version, @Alias,
                            @TipoLicencia, @Instalacion, @Usuarios, @AgenteAsignado,
                            @FechaAdquisicion, @FechaVencimiento,
                            @CostoMensual, @CicloFacturacion, @ValorRenovacionEstimado, @EsSuscripcion,
                            @Estatus, @Notas, @CreadoPor)",
                new
                {
                    req.IdEmpresa,
                    req.IdProductoCatalogo,
                    req.Producto,
                    req.NumeroSerie,
                    req.Version,
                    req.Alias,
                    req.TipoLicencia,
                    req.Instalacion,
                    Usuarios = req.Usuarios,
                    req.AgenteAsignado,
                    req.FechaAdquisicion,
                    req.FechaVencimiento,
                    req.CostoMensual,
                    req.CicloFacturacion,
                    req.ValorRenovacionEstimado,
                    req.EsSuscripcion,
                    req.Estatus,
                    req.Notas,
                    CreadoPor = usuario,
                });
        }
    }

    public async Task EliminarAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Deletes only the license row; no related table is touched here.
        await c.ExecuteAsync("DELETE FROM ECRMP_Licencias WHERE IdLicencia = @id", new { id });
    }

    /// <summary>
    /// Only VIGENTE licenses with a date are returned, and the bound is upper only, so already
    /// expired ones are included. With diasUmbral 30, anything due up to now plus 30 days is
    /// listed. Cost, catalog and company RFC fields are not selected, so those properties are not
    /// set.
    /// </summary>
    public async Task<IEnumerable<Licencia>> ProximasAVencerAsync(int diasUmbral)
    {
        using var c = _db.OpenConnection();
        // GETDATE carries the time of day, so the cutoff is exactly N days from now, not the end
        // of that day.
        return await c.QueryAsync<Licencia>(@"
                SELECT l.IdLicencia, l.IdEmpresa, l.Producto, l.NumeroSerie, l.TipoLicencia,
                       l.Usuarios, l.FechaAdquisicion, l.FechaVencimiento, l.Estatus,
                       e.RazonSocial AS EmpresaRazon
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
                WHERE l.Estatus = 'VIGENTE'
                  AND l.FechaVencimiento IS NOT NULL
                  AND l.FechaVencimiento <= DATEADD(DAY, @diasUmbral, GETDATE())
                ORDER BY l.FechaVencimiento ASC",
            new { diasUmbral });
    }
}
