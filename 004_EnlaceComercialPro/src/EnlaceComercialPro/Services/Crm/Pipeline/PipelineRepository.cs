/*
 * Reads and writes prospects and their opportunities through Dapper, with each method opening its
 * own connection from the injected context and disposing it when the method ends. No state is
 * shared between calls besides that context, so the methods can be called in any order. Listing
 * applies optional filters, saving inserts or updates depending on the id, deletion removes
 * dependent rows first, and the KPI method aggregates counts and values over the whole prospect
 * table.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Pipeline;

public class PipelineRepository : IPipelineRepository
{
    private readonly ICrmDbContext _db;
    public PipelineRepository(ICrmDbContext db) { _db = db; }

    public async Task<IEnumerable<Prospecto>> ListarAsync(string? estatus, string? texto)
    {
        using var c = _db.OpenConnection();

        // A null parameter turns its filter off. UltimoContacto is the latest scheduled activity
        // date for the prospect, or null when it has none.
        string sql = @"
                SELECT p.IdProspecto, p.Nombre, p.Empresa, p.Correo, p.Telefono, p.Origen, p.Estatus,
                       p.AsignadoA, p.Notas, p.RFC, p.Ciudad, p.ValorEstimado, p.FechaRegistro,
                       (SELECT MAX(FechaProgramada) FROM ECRMP_Actividades a WHERE a.IdProspecto = p.IdProspecto) AS UltimoContacto
                FROM ECRMP_Prospectos p
                WHERE (@estatus IS NULL OR p.Estatus = @estatus)
                  AND (@texto IS NULL OR p.Nombre LIKE @likeTexto OR p.Empresa LIKE @likeTexto OR p.Correo LIKE @likeTexto)
                ORDER BY p.FechaRegistro DESC";

        // Blank values become null so the SQL skips that filter. likeTexto wraps the text for a
        // contains match, so "ana" becomes "%ana%" and matches a Nombre of "Mariana".
        return await c.QueryAsync<Prospecto>(sql,
            new
            {
                estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = "%" + texto + "%"
            });
    }

    public async Task<Prospecto?> GetAsync(int id)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<Prospecto>(@"
                SELECT IdProspecto, Nombre, Empresa, Correo, Telefono, Origen, Estatus,
                       AsignadoA, Notas, RFC, Ciudad, ValorEstimado, FechaRegistro
                FROM ECRMP_Prospectos WHERE IdProspecto = @id", new { id });
    }

    public async Task<int> GuardarAsync(ProspectoReq req, string usuario)
    {
        using var c = _db.OpenConnection();

        // A missing id, zero or a negative id means insert. Only a positive id updates an existing
        // row.
        if (req.IdProspecto.HasValue && req.IdProspecto.Value > 0)
        {
            // A null Estatus keeps the stored status through ISNULL. Every other listed column is
            // overwritten, even with null.
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_Prospectos SET
                        Nombre = @Nombre, Empresa = @Empresa, Correo = @Correo, Telefono = @Telefono,
                        Origen = @Origen, Estatus = ISNULL(@Estatus, Estatus), AsignadoA = @AsignadoA,
                        RFC = @RFC, Ciudad = @Ciudad, ValorEstimado = @ValorEstimado
                    WHERE IdProspecto = @IdProspecto", req);
            // Returns the requested id without checking that any row matched.
            return req.IdProspecto.Value;
        }

        // New rows default to NUEVO, take FechaRegistro from the server clock, and return the
        // generated IdProspecto.
        return await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_Prospectos
                        (Nombre, Empresa, Correo, Telefono, Origen, Estatus, AsignadoA, RFC, Ciudad, ValorEstimado, FechaRegistro)
                    OUTPUT INSERTED.IdProspecto
                    VALUES (@Nombre, @Empresa, @Correo, @Telefono, @Origen, ISNULL(@Estatus,'NUEVO'),
                            @AsignadoA, @RFC, @Ciudad, @ValorEstimado, GETDATE())", req);
    }

    public async Task EliminarAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Notes, activities and opportunities are removed before the prospect row itself.
        await c.ExecuteAsync("DELETE FROM ECRMP_Notas WHERE IdProspecto = @id", new { id });
        await c.ExecuteAsync("DELETE FROM ECRMP_Actividades WHERE IdProspecto = @id", new { id });
        await c.ExecuteAsync("DELETE FROM ECRMP_Oportunidades WHERE IdProspecto = @id", new { id });
        await c.ExecuteAsync("DELETE FROM ECRMP_Prospectos WHERE IdProspecto = @id", new { id });
    }

    public async Task CambiarEstatusAsync(int id, string nuevoEstatus, string usuario)
    {
        using var c = _db.OpenConnection();
        // Only Estatus changes here. No stage history row is written.
        await c.ExecuteAsync("UPDATE ECRMP_Prospectos SET Estatus = @e WHERE IdProspecto = @id",
            new { id, e = nuevoEstatus });
    }

    public async Task<PipelineKpis> KpisAsync()
    {
        using var c = _db.OpenConnection();
        // Each named status gets its own count. Rows with any other status appear only in Total
        // and ValorTotal.
        var k = await c.QueryFirstOrDefaultAsync<PipelineKpis>(@"
                SELECT
                    COUNT(*) AS Total,
                    SUM(CASE WHEN Estatus = 'NUEVO' THEN 1 ELSE 0 END) AS Nuevos,
                    SUM(CASE WHEN Estatus = 'EN_CONTACTO' THEN 1 ELSE 0 END) AS EnContacto,
                    SUM(CASE WHEN Estatus = 'EN_NEGOCIACION' THEN 1 ELSE 0 END) AS EnNegociacion,
                    SUM(CASE WHEN Estatus = 'GANADO' THEN 1 ELSE 0 END) AS Ganados,
                    SUM(CASE WHEN Estatus = 'PERDIDO' THEN 1 ELSE 0 END) AS Perdidos,
                    ISNULL(SUM(ValorEstimado), 0) AS ValorTotal,
                    ISNULL(SUM(CASE WHEN Estatus = 'GANADO' THEN ValorEstimado ELSE 0 END), 0) AS ValorGanado
                FROM ECRMP_Prospectos");
        // Falls back to a default object if the query returns no row.
        return k ?? new PipelineKpis();
    }

    public async Task<IEnumerable<Oportunidad>> OportunidadesAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        // Newest opportunities come first, ordered by FechaCreacion.
        return await c.QueryAsync<Oportunidad>(@"
                SELECT IdOportunidad, IdProspecto, Titulo, MontoEstimado, Etapa, Probabilidad,
                       FechaCierreEstimada, Notas, AsignadoA, FechaCreacion
                FROM ECRMP_Oportunidades WHERE IdProspecto = @idProspecto
                ORDER BY FechaCreacion DESC", new { idProspecto });
    }
}
