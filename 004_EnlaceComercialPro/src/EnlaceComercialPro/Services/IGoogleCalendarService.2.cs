/*
 * Wraps Google Calendar: creating an appointment with optional invitee emails, which returns a
 * nullable string; listing Event objects between two times; and listing available time strings for
 * a given date.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Google.Apis.Calendar.v3.Data;

namespace EnlaceComercialPro.Services
{
    public interface IGoogleCalendarService
    {
        Task<string?> CrearCitaAsync(string summary, string description, DateTime start, DateTime end, IEnumerable<string>? emailsInvitados = null);
        Task<IEnumerable<Event>> GetEventosProximosAsync(DateTime inicio, DateTime fin);
        Task<List<string>> GetTiemposDisponiblesAsync(DateTime fecha);
    }
}
