/*
 * Sends booking confirmation, reminder and cancellation messages for a reservation id, each
 * reporting an OK flag with a detail string, and builds an .ics calendar file as bytes.
 */
using System.Net.Mail;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Models.Crm;
using MailKit.Net.Smtp;
using MailKit.Security;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Services.Crm.Booking;

public interface IBookingNotificacionesService
{
    Task<(bool OK, string Detalle)> EnviarConfirmacionAsync(int idReserva);
    Task<(bool OK, string Detalle)> EnviarRecordatorioAsync(int idReserva);
    Task<(bool OK, string Detalle)> EnviarCancelacionAsync(int idReserva);
    Task<byte[]> GenerarIcsAsync(int idReserva);
}
