/*
 * Runs the follow-up work for one ticket state change in a fixed order. It normalizes the new
 * state and stops early if nothing changed, sends the emails for that state, requests the
 * direct-billing quote on close, and then starts the automation triggers. Only the email sends sit
 * inside the try.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Efectos secundarios del cambio de estado de un ticket: correos al
/// cliente/agente, cotización de cobro directo y evaluación de triggers de automatización.
/// Los fallos de los correos se registran y se tragan: el cambio de estado ya quedó guardado
/// y un correo no debe romper el flujo del cambio.
/// </summary>
public class TicketEstadoEffects : ITicketEstadoEffects
{
    private readonly IHelpDeskMailService _mail;
    private readonly IAutomationEngineService _engine;
    private readonly ICobroDirectoService _cobroDirecto;
    private readonly ILogger<TicketEstadoEffects> _log;

    public TicketEstadoEffects(
        IHelpDeskMailService mail,
        IAutomationEngineService engine,
        ICobroDirectoService cobroDirecto,
        ILogger<TicketEstadoEffects> log)
    {
        _mail = mail;
        _engine = engine;
        _cobroDirecto = cobroDirecto;
        _log = log;
    }

    public async Task AplicarAsync(int idTicket, string? anterior, string nuevo, string usuario)
    {
        // The new state is trimmed and upper-cased, so " cerrado" matches the Cerrado case below.
        // A null becomes "", which matches no case.
        var estado = (nuevo ?? "").Trim().ToUpperInvariant();
        // The old state is only trimmed, and the comparison ignores case. For example, old "
        // asignado " and new "ASIGNADO" returns here, so no email, quote or trigger runs.
        if (string.Equals(anterior?.Trim(), estado, StringComparison.OrdinalIgnoreCase)) return;

        // Both Resuelto and Cerrado count here, so the TicketCerrado trigger also fires when a
        // ticket is only resolved.
        var resuelto = estado is TicketEstados.Resuelto or TicketEstados.Cerrado;

        try
        {
            switch (estado)
            {
                case TicketEstados.Cerrado:
                    // Resumen de cierre.
                    await _mail.EnviarResumenCierreAsync(idTicket);
                    break;
                // Two emails are sent in order. If the first one throws, the catch skips the
                // second.
                case TicketEstados.Asignado:
                    await _mail.EnviarAvisoAsignadoAsync(idTicket);
                    await _mail.EnviarAvisoAsignadoAgenteAsync(idTicket);
                    break;
                case TicketEstados.EnProceso:
                    await _mail.EnviarAvisoEnProcesoAsync(idTicket);
                    break;
                    // No se envía aviso automático al cambiar a espera.
            }
        }
        catch (Exception ex)
        {
            // Un correo no debe romper el cambio de estado ya guardado.
            _log.LogError(ex, "Fallo al enviar aviso por cambio de estado a {Estado} del ticket {IdTicket}", estado, idTicket);
        }

        // Cobro directo: al cerrarse el ticket se genera su cotización si aplica.
        if (estado == TicketEstados.Cerrado)
            await _cobroDirecto.GenerarCotizacionSiAplicaAsync(idTicket, usuario);

        // The same dictionary instance is passed to both trigger evaluations.
        var variables = new Dictionary<string, object?>
        {
            ["idTicket"] = idTicket,
            ["origen"] = "MANUAL",
            ["idReferencia"] = idTicket
        };
        // The task is discarded, not awaited, so this method returns without waiting for the
        // evaluation. The old state is passed as received, and the new state in its normalized
        // form.
        _ = _engine.EvaluarTriggerAsync(TriggerEvento.TicketCambioEstado, variables, anterior, estado);
        if (resuelto)
            _ = _engine.EvaluarTriggerAsync(TriggerEvento.TicketCerrado, variables);
    }
}
