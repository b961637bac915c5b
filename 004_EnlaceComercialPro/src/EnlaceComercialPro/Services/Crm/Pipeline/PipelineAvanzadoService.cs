using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Pipeline;

/// <summary>
/// Coordinates stage changes and bulk actions. Every stage change also writes a row to
/// ECRMP_EtapaHistorial.
/// </summary>
public class PipelineAvanzadoService : IPipelineAvanzadoService
{
    private readonly ICrmDbContext _db;
    public PipelineAvanzadoService(ICrmDbContext db) { _db = db; }

    /// <summary>Cambia la etapa de un prospecto y registra en historial.
    /// Calcula también DiasEnEtapaAnterior para métricas del embudo.</summary>
    public async Task<int> CambiarEtapaAsync(int idProspecto, string nuevaEtapa, string usuario)
    {
        // A blank stage is rejected before any connection is opened.
        if (string.IsNullOrWhiteSpace(nuevaEtapa))
            throw new ArgumentException("Etapa requerida.");

        using var c = _db.OpenConnection();

        // Leer etapa actual y su fecha de entrada (desde historial, buscando la más reciente)
        var ultimoHist = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT TOP 1 EtapaNueva, Fecha
                FROM ECRMP_EtapaHistorial WHERE IdProspecto = @id ORDER BY Fecha DESC",
            new { id = idProspecto });

        string? etapaAnterior = null;
        int? diasEnAnterior = null;

        // The latest history row gives the current stage and the date it was entered, unless Estatus
        // has since changed without a history row. Without
        // history, the prospect's own Estatus and FechaRegistro are used instead.
        if (ultimoHist != null)
        {
            etapaAnterior = (string?)ultimoHist.EtapaNueva;
            DateTime fechaIngreso = (DateTime)ultimoHist.Fecha;
            // .Days truncates, so 2 days 23 hours counts as 2.
            diasEnAnterior = (int)(DateTime.UtcNow - fechaIngreso).Days;
            var estatusActual = await c.ExecuteScalarAsync<string?>(
                "SELECT Estatus FROM ECRMP_Prospectos WHERE IdProspecto = @id",
                new { id = idProspecto });
            // Estatus changed without a history row: its entry date is unknown.
            if (estatusActual != null && !string.Equals(estatusActual, etapaAnterior, StringComparison.OrdinalIgnoreCase))
            {
                etapaAnterior = estatusActual;
                diasEnAnterior = null;
            }
        }
        else
        {
            // Fallback: la etapa actual del prospecto
            var prospecto = await c.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT Estatus, FechaRegistro FROM ECRMP_Prospectos WHERE IdProspecto = @id",
                new { id = idProspecto });
            // For an unknown id both values stay null. The insert below still runs with nulls.
            if (prospecto != null)
            {
                etapaAnterior = (string?)prospecto.Estatus;
                DateTime fechaIngreso = (DateTime)prospecto.FechaRegistro;
                diasEnAnterior = (int)(DateTime.UtcNow - fechaIngreso).Days;
            }
        }

        // No hay cambio real si las etapas son iguales
        if (string.Equals(etapaAnterior, nuevaEtapa, StringComparison.OrdinalIgnoreCase))
            return 0;

        // Reached only when the stage differs, ignoring case. An unchanged stage returned 0 above,
        // so callers can read 0 as "no change" and any other value as the new IdHist.
        await c.ExecuteAsync(
            "UPDATE ECRMP_Prospectos SET Estatus = @e WHERE IdProspecto = @id",
            new { id = idProspecto, e = nuevaEtapa });

        int idHist = await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_EtapaHistorial (IdProspecto, EtapaAnterior, EtapaNueva, Usuario, DiasEnEtapaAnterior)
                OUTPUT INSERTED.IdHist
                VALUES (@id, @ant, @nueva, @u, @dias)",
            new { id = idProspecto, ant = etapaAnterior, nueva = nuevaEtapa, u = usuario, dias = diasEnAnterior });
        return idHist;
    }

    /// <summary>Historial completo de etapas de un prospecto.</summary>
    public async Task<IEnumerable<EtapaHistorialDto>> HistorialAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        return await c.QueryAsync<EtapaHistorialDto>(@"
                SELECT IdHist, IdProspecto, EtapaAnterior, EtapaNueva, Usuario, DiasEnEtapaAnterior, Fecha
                FROM ECRMP_EtapaHistorial
                WHERE IdProspecto = @id
                ORDER BY Fecha DESC",
            new { id = idProspecto });
    }

    /// <summary>Acción unificada: cambia estatus de N prospectos y asigna a un usuario.</summary>
    public async Task<int> AccionMasivaAsync(BulkAccionReq req, string usuario)
    {
        // A null request or an empty id list returns 0 without touching the database.
        if (req?.Ids == null || req.Ids.Count == 0) return 0;

        using var c = _db.OpenConnection();
        if (c.State != System.Data.ConnectionState.Open) c.Open();
        // Status, assignment and notes commit together or not at all.
        using var tx = c.BeginTransaction();

        try
        {
            int afectados = 0;

            // Cambio de estatus
            if (!string.IsNullOrWhiteSpace(req.NuevoEstatus))
            {
                foreach (var id in req.Ids)
                {
                    // The history insert runs before the UPDATE so that p.Estatus still holds the
                    // old stage. An id with no prospect yields no row. DiasEnEtapaAnterior is left
                    // null here, and there is no same-stage check.
                    await c.ExecuteAsync(@"
                            INSERT INTO ECRMP_EtapaHistorial (IdProspecto, EtapaAnterior, EtapaNueva, Usuario)
                            SELECT @id, p.Estatus, @nueva, @u FROM ECRMP_Prospectos p WHERE p.IdProspecto = @id",
                        new { id, nueva = req.NuevoEstatus, u = usuario }, tx);
                    // The total counts updated rows per action. Three ids with both a status
                    // change and an assignment give 6.
                    afectados += await c.ExecuteAsync(
                        "UPDATE ECRMP_Prospectos SET Estatus = @e WHERE IdProspecto = @id",
                        new { id, e = req.NuevoEstatus }, tx);
                }
            }

            // Asignación: reasignar cuenta (AsignadoA) a un vendedor
            if (!string.IsNullOrWhiteSpace(req.AsignarA))
            {
                // Dapper expands @ids into one parameter per element.
                afectados += await c.ExecuteAsync(@"
                        UPDATE ECRMP_Prospectos SET AsignadoA = @u
                        WHERE IdProspecto IN @ids",
                    new { u = req.AsignarA, ids = req.Ids }, tx);
            }

            // Nota con contexto masivo
            if (!string.IsNullOrWhiteSpace(req.AgregarNota))
            {
                // Inserted notes are not added to the returned count.
                foreach (var id in req.Ids)
                {
                    await c.ExecuteAsync(@"
                            INSERT INTO ECRMP_Notas (IdProspecto, Texto, CreadoPor, FechaCreacion)
                            VALUES (@id, @t, @u, GETDATE())",
                        new { id, t = req.AgregarNota, u = usuario }, tx);
                }
            }

            tx.Commit();
            return afectados;
        }
        catch
        {
            // Undoes every action in the request, then rethrows.
            tx.Rollback();
            throw;
        }
    }
}
