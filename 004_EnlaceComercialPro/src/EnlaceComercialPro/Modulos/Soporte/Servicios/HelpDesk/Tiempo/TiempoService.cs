/*
 * Records and reports the time agents spend on helpdesk tickets in the Soporte_Tiempo table, using
 * Dapper over connections from the CRM context. Time enters in two ways: a timer that IniciarAsync
 * opens and DetenerAsync or DetenerAbiertosDelTicketAsync closes, or a finished manual entry from
 * RegistrarManualAsync. An open timer is a row with FechaInicioTrabajo set and FechaFinTrabajo
 * null, and every start and stop query depends on that pair. Each billable row that is closed or
 * recorded goes to ConsumirPolizaPorTiempoAsync, which deducts its hours from the ticket's active
 * policy and sends the agent a notification when hours are not covered or the deduction is
 * rejected.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;

public class TiempoService : ITiempoService
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Finds the active policy linked to a ticket, and _polizasAvanzado then deducts hours from
    /// that policy.
    /// </summary>
    private readonly IPolizaLicenciaService _polizaLic;
    // Para consumo de horas en pólizas de tiempo
    private readonly Polizas.IPolizasAvanzadoService _polizasAvanzado;
    private readonly INotificacionesService _notif;
    private readonly ILogger<TiempoService> _logger;

    public TiempoService(
        ICrmDbContext db,
        IPolizaLicenciaService polizaLic,
        Polizas.IPolizasAvanzadoService polizasAvanzado,
        INotificacionesService notif,
        ILogger<TiempoService> logger)
    {
        _db = db;
        _polizaLic = polizaLic;
        _polizasAvanzado = polizasAvanzado;
        _notif = notif;
        _logger = logger;
    }

    /// <summary>
    /// Returns only active activity types, sorted by Orden and then alphabetically by DisplayText
    /// when two types share the same Orden.
    /// </summary>
    public async Task<IReadOnlyList<TipoActividadItem>> ListarTiposAsync()
    {
        using var conn = _db.OpenConnection();
        var rows = await conn.QueryAsync<TipoActividadItem>(@"
            SELECT
                idTipoActividad      AS Id,
                Codigo,
                DisplayText,
                Descripcion,
                CostoPorHora,
                Ctr,
                Orden
            FROM Soporte_TipoActividad
            WHERE Activo = 1
            ORDER BY Orden, DisplayText");
        return rows.ToList();
    }

    /// <summary>
    /// Runs two queries on one connection: the ticket's entries and one aggregate row of totals.
    /// Entries sort newest first by end time, or by start time while a timer is still open, with
    /// idLog breaking ties. Open timers store NULL minutes, which SUM ignores, so running time is
    /// not counted in the totals. Only TotalMinutos is wrapped in COALESCE, so the billable and
    /// non-billable sums come back NULL for a ticket with no entries.
    /// </summary>
    public async Task<(IReadOnlyList<TiempoLogItem> Items, TiempoTotalTicket Total)> ListarPorTicketAsync(int idTicket)
    {
        using var conn = _db.OpenConnection();

        var logs = await conn.QueryAsync<TiempoLogItem>(@"
            SELECT
                l.idLog           AS IdLog,
                l.idTicket        AS IdTicket,
                l.idAgente        AS IdAgente,
                a.NombreCompleto  AS NombreAgente,
                l.MinutosTrabajados,
                l.TipoActividad,
                l.DescripcionTrabajo,
                l.Facturable,
                l.FechaInicioTrabajo,
                l.FechaFinTrabajo,
                l.CreadoPor,
                l.Fecha
            FROM Soporte_Tiempo l
            LEFT JOIN Soporte_Agentes a ON a.idAgente = l.idAgente
            WHERE l.idTicket = @idTicket
            ORDER BY COALESCE(l.FechaFinTrabajo, l.FechaInicioTrabajo) DESC, l.idLog DESC",
            new { idTicket });

        var total = await conn.QueryFirstOrDefaultAsync<TiempoTotalTicket>(@"
            SELECT
                COALESCE(SUM(MinutosTrabajados), 0)                             AS TotalMinutos,
                COUNT(1)                                                        AS CantidadEntradas,
                SUM(CASE WHEN Facturable = 1 THEN MinutosTrabajados ELSE 0 END) AS MinutosFacturables,
                SUM(CASE WHEN Facturable = 0 THEN MinutosTrabajados ELSE 0 END) AS MinutosNoFacturables
            FROM Soporte_Tiempo
            WHERE idTicket = @idTicket",
            new { idTicket });

        return (logs.ToList(), total ?? new TiempoTotalTicket());
    }

    /// <summary>
    /// Starting is idempotent for each agent and ticket: if the agent already has an open timer on
    /// the ticket, its idLog is returned and no new row is written.
    /// </summary>
    public async Task<int> IniciarAsync(int idTicket, int idAgente, string tipo, string? descripcion)
    {
        using var conn = _db.OpenConnection();

        // Impedir doble iniciar para el mismo agente en el mismo ticket
        var yaAbierto = await conn.ExecuteScalarAsync<int?>(@"
            SELECT idLog FROM Soporte_Tiempo
            WHERE idTicket = @idTicket
              AND idAgente = @idAgente
              AND FechaFinTrabajo IS NULL
              AND FechaInicioTrabajo IS NOT NULL",
            new { idTicket, idAgente });
        if (yaAbierto.HasValue)
            return yaAbierto.Value;

        // Timer rows start with NULL minutes and Facturable = 0, so stopping them deducts nothing
        // from the policy unless the flag is changed to 1 before the stop. A null tipo is stored
        // as TiposActividad.OTRO, and every type is stored in upper case.
        var idLog = await conn.ExecuteScalarAsync<int>(@"
            INSERT INTO Soporte_Tiempo
                (idTicket, idAgente, TipoActividad, DescripcionTrabajo,
                 MinutosTrabajados, Facturable,
                 FechaInicioTrabajo, CreadoPor, Fecha)
            VALUES
                (@idTicket, @idAgente, @TipoActividad, @DescripcionTrabajo,
                 NULL, 0,
                 GETDATE(), @idAgente, GETDATE());
            SELECT SCOPE_IDENTITY();",
            new
            {
                idTicket,
                idAgente,
                TipoActividad = (tipo ?? TiposActividad.OTRO).ToUpperInvariant(),
                DescripcionTrabajo = descripcion
            });

        return idLog;
    }

    /// <summary>
    /// Returns false when the agent had no open timer on the ticket, and true otherwise.
    /// </summary>
    public async Task<bool> DetenerAsync(int idTicket, int idAgente, string usuario)
    {
        using var conn = _db.OpenConnection();

        // Cerrar los logs abiertos del agente en este ticket
        var pendientes = (await conn.QueryAsync<(int IdLog, int Minutos, bool Fact)>(@"
            UPDATE Soporte_Tiempo
            SET FechaFinTrabajo    = GETDATE(),
                MinutosTrabajados  = CASE
                    WHEN MinutosTrabajados > 0 THEN MinutosTrabajados
                    WHEN DATEDIFF(MINUTE, FechaInicioTrabajo, GETDATE()) < 1 THEN 1
                    ELSE DATEDIFF(MINUTE, FechaInicioTrabajo, GETDATE())
                END
            OUTPUT inserted.idLog, inserted.MinutosTrabajados, inserted.Facturable
            WHERE idTicket = @idTicket
              AND idAgente = @idAgente
              AND FechaFinTrabajo IS NULL
              AND FechaInicioTrabajo IS NOT NULL",
            new { idTicket, idAgente })).ToList();

        if (pendientes.Count == 0)
            return false;

        // Each closed billable row is deducted separately, tagged DETENER. Non-billable rows are
        // skipped.
        foreach (var p in pendientes)
        {
            if (!p.Fact)
                continue;

            await ConsumirPolizaPorTiempoAsync(idTicket, p.Minutos, usuario, "DETENER");
        }

        return true;
    }

    /// <summary>
    /// Detiene TODOS los logs abiertos del ticket, sin importar qué agente los disparó.
    /// Se usa típicamente al cerrar/resolver un ticket para que el tiempo
    /// quede cerrado y disponible para cobrar.
    ///
    /// Retorna la cantidad de logs cerrados (0 si no había nada abierto).
    /// Tolerante a fallos: errores de consumo de póliza se loguean pero no propagan.
    /// </summary>
    public async Task<int> DetenerAbiertosDelTicketAsync(int idTicket, string usuario)
    {
        using var conn = _db.OpenConnection();

        // Uses the same closing rules as DetenerAsync, but with no agent filter, so it also stops
        // timers that other agents started.
        var abiertos = (await conn.QueryAsync<(int IdLog, int Minutos, bool Fact)>(@"
            UPDATE Soporte_Tiempo
            SET FechaFinTrabajo    = GETDATE(),
                MinutosTrabajados  = CASE
                    WHEN MinutosTrabajados > 0 THEN MinutosTrabajados
                    WHEN DATEDIFF(MINUTE, FechaInicioTrabajo, GETDATE()) < 1 THEN 1
                    ELSE DATEDIFF(MINUTE, FechaInicioTrabajo, GETDATE())
                END
            OUTPUT inserted.idLog, inserted.MinutosTrabajados, inserted.Facturable
            WHERE idTicket = @idTicket
              AND FechaFinTrabajo IS NULL
              AND FechaInicioTrabajo IS NOT NULL",
            new { idTicket })).ToList();

        if (abiertos.Count == 0) return 0;

        foreach (var p in abiertos)
        {
            if (!p.Fact)
                continue;

            // Deductions made while closing the ticket are tagged CIERRE_TICKET.
            await ConsumirPolizaPorTiempoAsync(idTicket, p.Minutos, usuario, "CIERRE_TICKET");
        }

        return abiertos.Count;
    }

    public async Task<int> RegistrarManualAsync(int idTicket, int idAgente, TiempoManualRequest req, string usuario)
    {
        // The range is checked before any connection is opened: 0 or negative minutes are
        // rejected, and so is anything over 1440.
        if (req.Minutos <= 0 || req.Minutos > 60 * 24)
            throw new InvalidOperationException("Los minutos deben ser entre 1 y 1440 (24 h).");

        using var conn = _db.OpenConnection();

        // Manual rows never get FechaInicioTrabajo or FechaFinTrabajo, so the open-timer filters
        // never match them. The ordering query places them by the end-or-start date it falls back
        // to.
        var idLog = await conn.ExecuteScalarAsync<int>(@"
            INSERT INTO Soporte_Tiempo
                (idTicket, idAgente, MinutosTrabajados, TipoActividad, DescripcionTrabajo, Facturable,
                 CreadoPor, Fecha)
            VALUES
                (@idTicket, @idAgente, @Minutos, @TipoActividad, @DescripcionTrabajo, @EsFacturable,
                 @idAgente, GETDATE());
            SELECT SCOPE_IDENTITY();",
            new
            {
                idTicket,
                idAgente,
                req.Minutos,
                TipoActividad = (req.Tipo ?? TiposActividad.OTRO).ToUpperInvariant(),
                DescripcionTrabajo = req.Descripcion,
                req.EsFacturable
            });

        // Si es facturable, consumir HH de las pólizas-proyecto del ticket
        if (req.EsFacturable)
            await ConsumirPolizaPorTiempoAsync(
                idTicket,
                req.Minutos,
                usuario,
                (req.Tipo ?? "MANUAL").ToUpperInvariant());

        return idLog;
    }

    /// <summary>
    /// Al guardar tiempo facturable en un ticket, busca la póliza-proyecto
    /// vinculada y descuenta el tiempo de su saldo de HH.
    /// Si el saldo no alcanza, notifica al usuario (NO bloquea el guardado del tiempo).
    /// </summary>
    private async Task ConsumirPolizaPorTiempoAsync(int idTicket, int minutos, string usuario, string tipo)
    {
        if (minutos <= 0) return;

        try
        {
            // Buscar póliza de ticket activa vinculada a este ticket (sea por horas, plan o proyecto).
            var polTicket = await _polizaLic.ObtenerPolizaActivaPorTicketAsync(idTicket, null);
            if (polTicket == null) return;

            // Solo descontar si el tiempo equivale a horas > 0
            var horasRequeridas = Math.Round(minutos / 60m, 2);
            if (horasRequeridas <= 0) return;

            // Consumir HORAS DETALLE de la póliza.
            var consumo = await _polizasAvanzado.ConsumirHorasDetalleAsync(
                polTicket.IdPoliza,
                new ConsumirHorasReq
                {
                    Horas = horasRequeridas,
                    IdTicket = idTicket,
                    Descripcion = $"Auto (ticket #{idTicket}): {tipo} {minutos} min"
                },
                usuario);

            // La notificación avisa al agente para que el supervisor decida ampliar el contrato.
            if (consumo.HorasNoCubiertas > 0)
            {
                // A failed notification is swallowed here so it cannot reach the outer catch
                // blocks, which would log it as a failed or rejected deduction.
                try
                {
                    await _notif.EnviarAsync(
                        usuario,
                        "POLIZA_SIN_SALDO",
                        $"Tiempo excede saldo de la póliza en ticket #{idTicket}",
                        $"Se consumieron {consumo.HorasCubiertas}h pero hay {consumo.HorasNoCubiertas}h NO cubiertas por la póliza. Se facturarán como excedente. Coordina con ventas para ampliar el contrato.",
                        $"/Soporte/Tickets/Ver?id={idTicket}",
                        "Soporte",
                        "Ticket",
                        idTicket);
                }
                catch { }
            }
        }
        catch (InvalidOperationException ex)
        {
            // An InvalidOperationException raised during the lookup or the deduction is treated as
            // a rejection: it is logged, and the agent is told the time was saved without a
            // deduction.
            _logger.LogWarning(ex, "Consumo de póliza rechazado para ticket {Id}: {Motivo}", idTicket, ex.Message);
            // A failure in this notice is ignored, so the warning above is the only record left.
            try
            {
                await _notif.EnviarAsync(
                    usuario,
                    "POLIZA_SIN_SALDO",
                    $"No se pudo descontar tiempo de la póliza en ticket #{idTicket}",
                    "El tiempo quedó registrado pero la póliza rechazó el consumo. Revisa el saldo o la vigencia del contrato.",
                    $"/Soporte/Tickets/Ver?id={idTicket}",
                    "Soporte",
                    "Ticket",
                    idTicket);
            }
            catch { }
        }
        catch (Exception ex)
        {
            // Any other exception is only logged, and no notification is sent.
            _logger.LogWarning(ex, "Auto-consumo póliza falló para ticket {Id}", idTicket);
        }
    }
}
