/*
 * Stores and reads CRM follow-up sequences (cadencias), their ordered steps and prospect
 * enrollments in SQL Server through Dapper. Every method opens its own connection from the
 * injected context and disposes it at the end, so calls share no state and can run in any order.
 * Steps hang off a sequence by IdCadencia, and an enrollment points at a step by matching its
 * PasoActual to the step's Orden. Listing and search queries return flat DTOs, with NULL text
 * columns turned into empty strings.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias;

/// <summary>
/// Administración de cadencias, pasos e inscripciones con Dapper.
/// </summary>
internal class CadenciasService : ICadenciaAdminService
{
    /// <summary>
    /// Source of connections; each method opens a new one and closes it when the method ends.
    /// </summary>
    private readonly ICrmDbContext _db;
    public CadenciasService(ICrmDbContext db) { _db = db; }

    /// <summary>Lista cadencias (todas o sólo activas) con métricas.</summary>
    public async Task<IEnumerable<CadenciaDto>> ListarCadenciasAsync(bool soloActivas = false)
    {
        using var conn = _db.OpenConnection();
        // The filter is one of two fixed strings and is never built from input, so putting it
        // straight into the SQL text adds nothing from the caller.
        var where = soloActivas ? "WHERE Activa=1" : "";
        // Each metric is a separate correlated subquery per sequence; MinutosEstimados uses ISNULL
        // so a sequence with no steps shows 0 rather than NULL, and active sequences sort before
        // inactive ones, each group by name.
        var sql = $@"
SELECT IdCadencia, Nombre, ISNULL(Descripcion,'') AS Descripcion, Tipo, Activa,
  (SELECT COUNT(*) FROM dbo.CadenciaPasos p WHERE p.IdCadencia=c.IdCadencia) AS TotalPasos,
  ISNULL((SELECT SUM(MinutosEjecucion) FROM dbo.CadenciaPasos p WHERE p.IdCadencia=c.IdCadencia),0) AS MinutosEstimados,
  (SELECT COUNT(*) FROM dbo.CadenciaInscripciones i WHERE i.IdCadencia=c.IdCadencia) AS TotalInscritos,
  (SELECT COUNT(*) FROM dbo.CadenciaInscripciones i WHERE i.IdCadencia=c.IdCadencia AND i.Estado='Activa') AS InscritosActivos,
  (SELECT COUNT(*) FROM dbo.CadenciaInscripciones i WHERE i.IdCadencia=c.IdCadencia AND i.Estado='Completada') AS InscritosCompletados,
  (SELECT COUNT(*) FROM dbo.CadenciaInscripciones i WHERE i.IdCadencia=c.IdCadencia AND i.Estado='Respondió') AS InscritosRespondieron
FROM dbo.Cadencias c {where}
ORDER BY Activa DESC, Nombre";
        return await conn.QueryAsync<CadenciaDto>(sql);
    }

    /// <summary>Crea o actualiza una cadencia.</summary>
    public async Task<int> GuardarCadenciaAsync(CadenciaDto c, string usuario)
    {
        using var conn = _db.OpenConnection();
        // An id above zero means edit and anything else means insert; the update returns the id it
        // was given even when no row has that id.
        if (c.IdCadencia > 0)
        {
            await conn.ExecuteAsync(@"UPDATE dbo.Cadencias SET Nombre=@Nombre, Descripcion=@Descripcion, Tipo=@Tipo, Activa=@Activa,
                FechaModificacion=GETDATE() WHERE IdCadencia=@IdCadencia", c);
            return c.IdCadencia;
        }
        // SCOPE_IDENTITY is read in the same batch as the INSERT, so it gives this row's new key;
        // it is cast because the column value comes back as a decimal.
        var id = await conn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.Cadencias (Nombre, Descripcion, Tipo, Activa, FechaCreacion, UsuarioCreacion)
VALUES (@Nombre, @Descripcion, @Tipo, @Activa, GETDATE(), @CreadoPor); SELECT CAST(SCOPE_IDENTITY() AS int);", new { c.Nombre, c.Descripcion, c.Tipo, c.Activa, CreadoPor = usuario });
        return id;
    }

    /// <summary>Elimina una cadencia.</summary>
    public async Task EliminarCadenciaAsync(int idCadencia)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync("DELETE FROM dbo.Cadencias WHERE IdCadencia=@Id", new { id = idCadencia });
    }

    // ---------------- Pasos ----------------

    /// <summary>Pasos de una cadencia ordenados.</summary>
    public async Task<IEnumerable<CadenciaPasoDto>> ListarPasosAsync(int idCadencia)
    {
        using var conn = _db.OpenConnection();
        // Steps come back sorted by Orden, the same number that enrollments use in PasoActual.
        return await conn.QueryAsync<CadenciaPasoDto>(
            "SELECT IdPaso, IdCadencia, Orden, Day, Tipo, Titulo, ISNULL(Descripcion,'') AS Descripcion, MinutosEjecucion FROM dbo.CadenciaPasos WHERE IdCadencia=@Id ORDER BY Orden",
            new { id = idCadencia });
    }

    /// <summary>Crea o actualiza un paso.</summary>
    public async Task<int> GuardarPasoAsync(CadenciaPasoDto p)
    {
        using var conn = _db.OpenConnection();
        // Same rule as for sequences: a positive IdPaso updates that step and anything else
        // inserts under p.IdCadencia.
        if (p.IdPaso > 0)
        {
            await conn.ExecuteAsync(@"UPDATE dbo.CadenciaPasos SET Orden=@Orden, Day=@Day, Tipo=@Tipo, Titulo=@Titulo, Descripcion=@Descripcion, MinutosEjecucion=@MinutosEjecucion
                WHERE IdPaso=@IdPaso", p);
            return p.IdPaso;
        }
        var id = await conn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.CadenciaPasos (IdCadencia, Orden, Day, Tipo, Titulo, Descripcion, MinutosEjecucion)
VALUES (@IdCadencia, @Orden, @Day, @Tipo, @Titulo, @Descripcion, @MinutosEjecucion); SELECT CAST(SCOPE_IDENTITY() AS int);", p);
        return id;
    }

    /// <summary>Elimina un paso.</summary>
    public async Task EliminarPasoAsync(int idPaso)
    {
        using var conn = _db.OpenConnection();
        await conn.ExecuteAsync("DELETE FROM dbo.CadenciaPasos WHERE IdPaso=@Id", new { id = idPaso });
    }

    // ---------------- Inscripciones ----------------

    /// <summary>Lista inscripciones (opcionalmente de una cadencia) con info del pendiente del paso.</summary>
    public async Task<IEnumerable<CadenciaInscripcionDto>> ListarInscripcionesAsync(int? idCadencia = null)
    {
        using var conn = _db.OpenConnection();
        var where = idCadencia.HasValue ? "WHERE i.IdCadencia=@idCadencia" : "";
        // The LEFT JOIN gives the current step by Orden, so its columns are NULL when no step has
        // that order; OUTER APPLY adds the open task (Pendiente or EnProceso) with the earliest
        // due date for the same prospect and sequence, or NULLs if there is none.
        var sql = $@"
SELECT i.IdInscripcion, i.IdCadencia, c.Nombre AS CadenciaNombre, i.IdProspecto, p.Nombre AS ProspectoNombre, p.SoloDe, p.Correo,
       i.PasoActual, i.Estado, i.FechaInscripcion,
       pasoA.Orden AS PasoActualOrden, pasoA.Tipo AS PasoActualTipo, pasoA.Titulo AS PasoActualTitulo,
       t.IdTarea AS TareaPendiente, t.FechaVencimiento AS FechaPasoPendiente, t.Estado AS EstadoPasoPendiente
FROM dbo.CadenciaInscripciones i
JOIN dbo.Cadencias    c ON c.IdCadencia=i.IdCadencia
JOIN dbo.Prospectos   p ON p.IdProspecto=i.IdProspecto
LEFT JOIN dbo.CadenciaPasos pasoA ON pasoA.IdCadencia=i.IdCadencia AND pasoA.Orden=i.PasoActual
OUTER APPLY (SELECT TOP 1 t2.IdTarea, t2.FechaVencimiento, t2.Estado FROM dbo.Tareas t2
             WHERE t2.IdProspecto=i.IdProspecto AND t2.IdCadencia=i.IdCadencia AND t2.Estado IN ('Pendiente','EnProceso') ORDER BY t2.FechaVencimiento) t
{where}
ORDER BY i.Estado, i.FechaInscripcion DESC";
        // idCadencia is always passed, and only the WHERE text decides whether it is used; rows
        // sort alphabetically by Estado, then newest enrollment first.
        return await conn.QueryAsync<CadenciaInscripcionDto>(sql, new { idCadencia });
    }

    /// <summary>Inscribe un prospecto en una cadencia (no duplica activa). Devuelve (ok, mensaje).</summary>
    public async Task<(bool ok, string? error)> InscribirAsync(int idCadencia, int idProspecto, string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        // With no owner given the ownership check is skipped; with one, a prospect owned by
        // someone else is turned away before any write.
        if (soloDe != null)
        {
            var de = await conn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.Prospectos WHERE IdProspecto=@p AND SoloDe=@u", new { p = idProspecto, u = soloDe });
            if (de == 0) return (false, "Prospecto de otro SoloDe");
        }
        // Only an 'Activa' enrollment blocks a new one, so a prospect whose earlier run ended as
        // 'Completada' can be enrolled again.
        var existentes = await conn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.CadenciaInscripciones WHERE IdCadencia=@C AND IdProspecto=@P AND Estado='Activa'", new { c = idCadencia, p = idProspecto });
        if (existentes > 0) return (false, "El prospecto ya está en esta cadencia");

        // A new enrollment always starts at PasoActual 1, which joins to the step whose Orden is
        // 1.
        await conn.ExecuteAsync(@"INSERT INTO dbo.CadenciaInscripciones (IdCadencia, IdProspecto, PasoActual, Estado, FechaInscripcion)
VALUES (@c, @p, 1, 'Activa', GETDATE())", new { c = idCadencia, p = idProspecto });
        return (true, null);
    }

    /// <summary>Cambia el estado de una inscripción (pendiente/completada/pausada/respondió/etc.).</summary>
    public async Task CambiarEstadoInscripcionAsync(int idInscripcion, string estado)
    {
        using var conn = _db.OpenConnection();
        // FechaUltimaEjecucion is stamped only for states outside 'Activa' and 'Pausada'; for
        // example 'Completada' sets it to now, while 'Pausada' keeps the earlier value.
        await conn.ExecuteAsync(@"UPDATE dbo.CadenciaInscripciones SET Estado=@estado,
            FechaUltimaEjecucion=CASE WHEN @estado NOT IN ('Activa','Pausada') THEN GETDATE() ELSE FechaUltimaEjecucion END
            WHERE IdInscripcion=@id", new { id = idInscripcion, estado });
    }

    // ---------------- Búsqueda ----------------

    /// <summary>Busca prospectos por nombre/empresa/teléfono (filtro SoloDe).</summary>
    public async Task<IEnumerable<CadenciaProspectoLite>> BuscarProspectosAsync(string q, string? soloDe = null)
    {
        using var conn = _db.OpenConnection();
        // A null query becomes empty, so the pattern is "%%", which matches every row whose
        // Nombre, Empresa or Telefono is not NULL, capped at 30 by name; " Ana " becomes "%Ana%".
        var qn = (q ?? "").Trim();
        var like = "%" + qn + "%";
        var sql = @"SELECT TOP 30 IdProspecto, Nombre, ISNULL(Empresa,'') AS Empresa, ISNULL(Telefono,'') AS Telefono, Estatus
                    FROM dbo.Prospectos WHERE (@soloDe IS NULL OR SoloDe=@soloDe) AND (Nombre LIKE @like OR Empresa LIKE @like OR Telefono LIKE @like)
                    ORDER BY Nombre";
        return await conn.QueryAsync<CadenciaProspectoLite>(sql, new { q = qn, like, soloDe });
    }
}
