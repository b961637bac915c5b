/*
 * Runs automated actions on a help-desk ticket. Each method opens its own connection and issues
 * one parameterized SQL batch. The methods share only the injected context and need no particular
 * call order.
 */
using Dapper;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion
{
    public sealed class TicketAccionesAutomatizacionService : ITicketAccionesAutomatizacionService
    {
        private readonly ICrmDbContext _db;

        public TicketAccionesAutomatizacionService(ICrmDbContext db) { _db = db; }

        public async Task AsignarAgenteAsync(int idTicket, string agente)
        {
            using var cn = _db.OpenConnection();
            // The agent is cleared first. As a result, a null name, or one that matches no user by
            // full name or Windows login, leaves the ticket unassigned. When several users match,
            // TOP 1 keeps any one of them.
            await cn.ExecuteAsync(
                @"UPDATE dbo.Crm_HelpDesk_Ticket SET AgenteId = NULL WHERE IdTicket = @IdTicket;
                  IF @Agente IS NOT NULL BEGIN DECLARE @idu INT;
                     SELECT TOP 1 @idu = IdUsuario FROM dbo.Sistema_Usuarios WHERE NombreCompleto = @Agente OR UsuarioWindows = @Agente;
                     IF @idu IS NOT NULL UPDATE dbo.Crm_HelpDesk_Ticket SET AgenteId = @idu WHERE IdTicket = @IdTicket; END",
                new { IdTicket = idTicket, Agente = agente });
        }

        public async Task AgregarTagAsync(int idTicket, string tag)
        {
            using var cn = _db.OpenConnection();
            // When no tag has this trimmed name, the scalar comes back as 0 and nothing is linked.
            // Tags are never created here.
            var idEtiq = await cn.ExecuteScalarAsync<int>(
                "SELECT TOP 1 IdEtiqueta FROM dbo.Crm_Tag WHERE Nombre = @N", new { N = tag.Trim() });
            if (idEtiq > 0)
                await cn.ExecuteAsync(@"IF NOT EXISTS (SELECT 1 FROM dbo.Crm_Etiqueta_Entidad WHERE IdEtiqueta=@E AND Entidad='ticket' AND IdEntidad=@Id)
                    INSERT INTO dbo.Crm_Etiqueta_Entidad (IdEtiqueta, Entidad, IdEntidad) VALUES (@E,'ticket',@Id)",
                    new { E = idEtiq, Id = idTicket });
        }

        public async Task EscalarNivelAsync(int idTicket)
        {
            using var cn = _db.OpenConnection();
            // The new target is one hour after the current target, or after the opening date if no
            // target is set. For example, a target of 10:00 becomes 11:00.
            await cn.ExecuteAsync(
                @"UPDATE dbo.Crm_HelpDesk_Ticket SET Prioridad = N'Urgente',
                       FechaObjetivoRespuesta = DATEADD(HOUR, 1, ISNULL(FechaObjetivoRespuesta, FechaApertura))
                  WHERE IdTicket = @IdTicket", new { IdTicket = idTicket });
        }
    }
}
