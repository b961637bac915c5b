/*
 * Persists the support module's configuration in three tables through Dapper, and also offers a
 * read-only product lookup. Every method gets its own connection from the injected ICrmDbContext
 * and disposes it on return, so no connection or transaction is shared and the calls can run in
 * any order. Each save method picks update or insert from the key on the DTO. Each list method can
 * narrow its rows with a fixed activity clause.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;


namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;

public sealed class SoporteConfiguracionService : ISoporteConfiguracionService
{
    /// <summary>
    /// Source of every connection; the service holds no other state.
    /// </summary>
    private readonly ICrmDbContext _db;

    public SoporteConfiguracionService(ICrmDbContext db)
    {
        _db = db;
    }



    public async Task<IEnumerable<TipoPolizaDto>> ListarTiposPolizaAsync(bool soloActivos = true)
    {
        // The using declaration disposes the connection when the method exits, also when the query
        // throws.
        using var conn = _db.OpenConnection();
        // The WHERE 1=1 in the query lets this fragment be appended or left out without other
        // changes, and only these two fixed strings are ever interpolated, so no caller value
        // enters the SQL text.
        var filtro = soloActivos ? "AND Activo = 1" : "";
        var sql = $@"SELECT IdPlan, Nombre, ModoIncidentes, ModoHoras, HorasIncluidas, TasaHoraExtra,
                             Precio, VigenciaDias, Activo, Notas
                      FROM dbo.soporte_tiposPoliza
                      WHERE 1=1 {filtro}
                      ORDER BY Nombre;";
        // Dapper maps the selected columns to TipoPolizaDto properties by name.
        return await conn.QueryAsync<TipoPolizaDto>(sql);
    }

    public async Task<int> GuardarTipoPolizaAsync(TipoPolizaDto t)
    {
        using var conn = _db.OpenConnection();
        // A positive IdPlan means an existing row; 0 or a negative value takes the insert branch,
        // so a new plan sent with IdPlan 0 gets whatever identity the table assigns.
        if (t.IdPlan > 0)
        {
            await conn.ExecuteAsync(@"UPDATE dbo.soporte_tiposPoliza
                                                 SET Nombre=@Nombre, ModoIncidentes=@ModoIncidentes, ModoHoras=@ModoHoras, HorasIncluidas=@HorasIncluidas,
                                                     TasaHoraExtra=@TasaHoraExtra, Precio=@Precio, VigenciaDias=@VigenciaDias, Activo=@Activo, Notas=@Notas
                                                 WHERE IdPlan=@IdPlan;", t);
            // Returns the caller's key as given; the count of rows the UPDATE touched is not read,
            // so an IdPlan with no matching row still comes back unchanged.
            return t.IdPlan;
        }
        // The trailing SELECT runs in the same batch, so SCOPE_IDENTITY yields the identity made
        // by this INSERT, cast to int to match ExecuteScalarAsync<int>.
        return await conn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.soporte_tiposPoliza
                (Nombre, ModoIncidentes, ModoHoras, HorasIncluidas, TasaHoraExtra, Precio, VigenciaDias, Activo, Notas)
              VALUES (@Nombre, @ModoIncidentes, @ModoHoras, @HorasIncluidas, @TasaHoraExtra, @Precio, @VigenciaDias, @Activo, @Notas);
              SELECT CAST(SCOPE_IDENTITY() AS int);", t);
    }

    public async Task EliminarTipoPolizaAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // Deleting an id that has no row affects nothing and raises no error here.
        await conn.ExecuteAsync("DELETE FROM dbo.soporte_tiposPoliza WHERE IdPlan=@id;", new { id });
    }

    // ═════════ Productos de licencia

    public async Task<IEnumerable<ProductoLicenciaItem>> ListarProductosLicenciaAsync()
    {
        // Returns every product, active or not, ordered by name.
        using var conn = _db.OpenConnection();
        return await conn.QueryAsync<ProductoLicenciaItem>(
            "SELECT IdProducto, Nombre, Sku FROM dbo.productosServicios ORDER BY Nombre;");
    }

    // ═════════ Catálogo de licencias

    public async Task<IEnumerable<LicenciaCatalogoDto>> ListarCatalogoLicenciasAsync(bool soloActivos = true)
    {
        using var conn = _db.OpenConnection();
        // Uses the same fixed-fragment filter as the policy types; the default of true hides
        // inactive catalogue entries.
        var filtro = soloActivos ? "AND Activo = 1" : "";
        var sql = $@"SELECT IdProducto, Descripcion, PlanPrecio, UrlServidor, Sku, Licencias, TokenGenerico,
                             ClienteApi, SecretoApi, Empresa, Admin, Precio, MasMenos, ImpuestoPct, Contado,
                             Credito, AltaCredito, Clasificacion, Activo, Notas
                      FROM dbo.servicios_licencias
                      WHERE 1=1 {filtro}
                      ORDER BY Descripcion;";
        return await conn.QueryAsync<LicenciaCatalogoDto>(sql);
    }

    public async Task<int> GuardarCatalogoLicenciaAsync(LicenciaCatalogoDto p)
    {
        using var conn = _db.OpenConnection();
        // Follows the same upsert rule: an IdProducto above 0 rewrites that row and returns the
        // key, otherwise the row is inserted and its new identity returned.
        if (p.IdProducto > 0)
        {
            await conn.ExecuteAsync(@"UPDATE dbo.servicios_licencias
                                                 SET Descripcion=@Descripcion, PlanPrecio=@PlanPrecio, UrlServidor=@UrlServidor, Sku=@Sku, Licencias=@Licencias,
                                                     TokenGenerico=@TokenGenerico, ClienteApi=@ClienteApi, SecretoApi=@SecretoApi, Empresa=@Empresa, Admin=@Admin,
                                                     Precio=@Precio, MasMenos=@MasMenos, ImpuestoPct=@ImpuestoPct, Contado=@Contado, Credito=@Credito, AltaCredito=@AltaCredito,
                                                     Clasificacion=@Clasificacion, Activo=@Activo, Notas=@Notas
                                                 WHERE IdProducto=@IdProducto;", p);
            return p.IdProducto;
        }
        return await conn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.servicios_licencias
                (Descripcion, PlanPrecio, UrlServidor, Sku, Licencias, TokenGenerico, ClienteApi, SecretoApi, Empresa, Admin, Precio,
                 MasMenos, ImpuestoPct, Contado, Credito, AltaCredito, Clasificacion, Activo, Notas)
              VALUES (@Descripcion, @PlanPrecio, @UrlServidor, @Sku, @Licencias, @TokenGenerico, @ClienteApi, @SecretoApi, @Empresa, @Admin, @Precio,
                      @MasMenos, @ImpuestoPct, @Contado, @Credito, @AltaCredito, @Clasificacion, @Activo, @Notas);
              SELECT CAST(SCOPE_IDENTITY() AS int);", p);
    }

    public async Task EliminarCatalogoLicenciaAsync(int id)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync("DELETE FROM dbo.servicios_licencias WHERE IdProducto=@id;", new { id });
    }

    // ═════════ Reglas de SLA

    public async Task<IEnumerable<SlaReglaDto>> ListarReglasSlaAsync(bool soloActivas = false)
    {
        using var conn = _db.OpenConnection();
        // Unlike the other two lists, this one defaults to including inactive rules, and the flag
        // column here is Activa rather than Activo.
        var filtro = soloActivas ? "AND Activa = 1" : "";
        // Rules are ranked by priority: 'Alta' sorts first, 'Media' second and any other value,
        // NULL included, third, so rules marked 'Baja' and 'Alta' come back as Alta then Baja.
        var sql = $@"SELECT IdRegla, Prioridad, RespuestaHoras, ResolucionHoras, EscalarAHoras, Activa, Notas
                      FROM dbo.soporte_slaReglas
                      WHERE 1=1 {filtro}
                      ORDER BY CASE Prioridad WHEN 'Alta' THEN 1 WHEN 'Media' THEN 2 ELSE 3 END;";
        return await conn.QueryAsync<SlaReglaDto>(sql);
    }

    public async Task<int> GuardarReglaSlaAsync(SlaReglaDto r)
    {
        using var conn = _db.OpenConnection();
        // A rule with IdRegla 0 is inserted and gets a new identity; a positive IdRegla overwrites
        // every column of that rule, Notas included, with the DTO's values.
        if (r.IdRegla > 0)
        {
            await conn.ExecuteAsync(@"UPDATE dbo.soporte_slaReglas
                                                 SET Prioridad=@Prioridad, RespuestaHoras=@RespuestaHoras, ResolucionHoras=@ResolucionHoras,
                                                     EscalarAHoras=@EscalarAHoras, Activa=@Activa, Notas=@Notas
                                                 WHERE IdRegla=@IdRegla;", r);
            return r.IdRegla;
        }
        return await conn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.soporte_slaReglas
                (Prioridad, RespuestaHoras, ResolucionHoras, EscalarAHoras, Activa, Notas)
              VALUES (@Prioridad, @RespuestaHoras, @ResolucionHoras, @EscalarAHoras, @Activa, @Notas);
              SELECT CAST(SCOPE_IDENTITY() AS int);", r);
    }

    public async Task EliminarReglaSlaAsync(int id)
    {
        using var conn = _db.OpenConnection();
        // As in the other deletes, the affected-row count is discarded, so the caller can't tell
        // whether a rule was removed.
        await conn.ExecuteAsync("DELETE FROM dbo.soporte_slaReglas WHERE IdRegla=@id;", new { id });
    }
}
