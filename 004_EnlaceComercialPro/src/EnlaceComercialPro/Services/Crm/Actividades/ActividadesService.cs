/*
 * Reads and writes CRM activities in ECRMP_Actividades with Dapper, joining the prospect's name
 * and company for display. Each method opens its own connection from the injected context and
 * disposes it on return. Saving either updates or inserts, depending on the request id. Completion
 * can also be set or cleared separately. A template row can be turned into a new pending activity
 * scheduled relative to today.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Actividades
{
    public class ActividadesService : IActividadesService
    {
        private readonly ICrmDbContext _db;

        public ActividadesService(ICrmDbContext db) { _db = db; }

        public async Task<IEnumerable<ActividadFull>> ListarAsync(string? estado, string? tipo, int? idProspecto, DateTime? desde, DateTime? hasta)
        {
            using var c = _db.OpenConnection();
            // Status is matched case-insensitively against three fixed fragments, and only these
            // literals are interpolated into the SQL. Any other or null status adds no filter.
            // VENCIDA means not completed and scheduled before the database server's current time.
            var where = (estado ?? "").ToUpper() switch
            {
                "PENDIENTE" => "AND a.Completado = 0 ",
                "COMPLETADO" => "AND a.Completado = 1 ",
                "VENCIDA" => "AND a.Completado = 0 AND a.FechaProgramada < GETDATE() ",
                _ => ""
            };
            // The remaining filters are parameters that are skipped when null. The hasta bound is
            // exclusive, so passing the next day's midnight covers a whole day. Pending activities
            // sort before completed ones, each group by scheduled date.
            return await c.QueryAsync<ActividadFull>($@"
                SELECT a.IdActividad, a.IdProspecto, a.IdOportunidad, a.Tipo, a.FechaProgramada,
                       a.Asunto, a.Notas, a.Completado, a.CreadoPor, a.FechaCreacion,
                       a.FechaCompletado, a.DuracionMinutos,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_Actividades a
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = a.IdProspecto
                WHERE 1=1
                  {where}
                  AND (@tipo IS NULL OR a.Tipo = @tipo)
                  AND (@idProspecto IS NULL OR a.IdProspecto = @idProspecto)
                  AND (@desde IS NULL OR a.FechaProgramada >= @desde)
                  AND (@hasta IS NULL OR a.FechaProgramada < @hasta)
                ORDER BY a.Completado ASC, a.FechaProgramada ASC",
                new { tipo = string.IsNullOrWhiteSpace(tipo) ? null : tipo, idProspecto, desde, hasta });
        }

        public async Task<ActividadFull?> GetAsync(int id)
        {
            using var c = _db.OpenConnection();
            return await c.QueryFirstOrDefaultAsync<ActividadFull>(@"
                SELECT a.IdActividad, a.IdProspecto, a.IdOportunidad, a.Tipo, a.FechaProgramada,
                       a.Asunto, a.Notas, a.Completado, a.CreadoPor, a.FechaCreacion,
                       a.FechaCompletado, a.DuracionMinutos,
                       p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                FROM ECRMP_Actividades a
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = a.IdProspecto
                WHERE a.IdActividad = @id", new { id });
        }

        public async Task<int> GuardarAsync(ActividadReq req, string usuario)
        {
            using var c = _db.OpenConnection();
            // A positive IdActividad means update. A null, zero or negative id creates a new row.
            if (req.IdActividad is int id && id > 0)
            {
                await c.ExecuteAsync(@"
                    UPDATE ECRMP_Actividades SET
                        IdProspecto = @IdProspecto, IdOportunidad = @IdOportunidad,
                        Tipo = @Tipo, FechaProgramada = @FechaProgramada,
                        Asunto = @Asunto, Notas = @Notas, Completado = @Completado,
                        DuracionMinutos = @DuracionMinutos,
                        FechaCompletado = CASE WHEN @Completado = 1 AND FechaCompletado IS NULL THEN GETDATE() ELSE FechaCompletado END
                    WHERE IdActividad = @IdActividad", req);
                // The incoming id is returned whether or not a row matched.
                return id;
            }
            // OUTPUT INSERTED.IdActividad returns the new key. CreadoPor comes from the usuario
            // argument rather than the request, and FechaCreacion comes from the server clock.
            return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_Actividades
                    (IdProspecto, IdOportunidad, Tipo, FechaProgramada, Asunto, Notas, Completado,
                     CreadoPor, FechaCreacion, DuracionMinutos)
                OUTPUT INSERTED.IdActividad
                VALUES (@IdProspecto, @IdOportunidad, @Tipo, @FechaProgramada, @Asunto, @Notas, @Completado,
                        @CreadoPor, GETDATE(), @DuracionMinutos)",
                new
                {
                    req.IdProspecto,
                    req.IdOportunidad,
                    req.Tipo,
                    req.FechaProgramada,
                    req.Asunto,
                    req.Notas,
                    req.Completado,
                    req.DuracionMinutos,
                    CreadoPor = usuario
                });
        }

        public async Task EliminarAsync(int id)
        {
            using var c = _db.OpenConnection();
            await c.ExecuteAsync("DELETE FROM ECRMP_Actividades WHERE IdActividad = @id", new { id });
        }

        public async Task CompletarAsync(int id)
        {
            using var c = _db.OpenConnection();
            // Unlike GuardarAsync, this overwrites FechaCompletado on every call, so completing
            // twice moves the date forward.
            await c.ExecuteAsync("UPDATE ECRMP_Actividades SET Completado = 1, FechaCompletado = GETDATE() WHERE IdActividad = @id", new { id });
        }

        public async Task ReabrirAsync(int id)
        {
            using var c = _db.OpenConnection();
            // Clearing the date lets a later GuardarAsync with Completado = 1 stamp a fresh one.
            await c.ExecuteAsync("UPDATE ECRMP_Actividades SET Completado = 0, FechaCompletado = NULL WHERE IdActividad = @id", new { id });
        }

        public async Task<int> AplicarPlantillaAsync(int idProspecto, int idPlantilla, string usuario)
        {
            using var c = _db.OpenConnection();
            var tpl = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT Nombre, Tipo, AsuntoSugerido, NotasSugeridas, DiasOffset, DuracionMinutos
                FROM ECRMP_PlantillasActividad WHERE IdPlantilla = @id", new { id = idPlantilla });
            // A missing template throws instead of inserting anything.
            if (tpl == null) throw new ArgumentException("Plantilla de actividad no encontrada.");

            // The local machine's today at midnight plus DiasOffset days. An offset of 3 applied
            // on the 10th schedules the activity for the 13th at 00:00.
            DateTime fecha = DateTime.Today.AddDays((int)tpl.DiasOffset);
            // The new activity is always pending and IdOportunidad is left out of the column list.
            // The new id comes back through OUTPUT.
            return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_Actividades
                    (IdProspecto, Tipo, FechaProgramada, Asunto, Notas, Completado,
                     CreadoPor, FechaCreacion, DuracionMinutos)
                OUTPUT INSERTED.IdActividad
                VALUES (@IdProspecto, @Tipo, @FechaProgramada, @Asunto, @Notas, 0,
                        @Usuario, GETDATE(), @Duracion)",
                new
                {
                    IdProspecto = idProspecto,
                    Tipo = (string)tpl.Tipo,
                    FechaProgramada = fecha,
                    Asunto = (string?)tpl.AsuntoSugerido,
                    Notas = (string?)tpl.NotasSugeridas,
                    Usuario = usuario,
                    Duracion = (int?)tpl.DuracionMinutos
                });
        }
    }
}
