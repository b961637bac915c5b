/*
 * Google Calendar contract: create an appointment with optional invitee emails and get a string
 * back, fetch the library's events between two times, and list the available times for a date as
 * strings.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Google.Apis.Calendar.v3.Data;

namespace EnlaceComercialPro.Services
{
    public interface IGoogleCalendarService
    {
        Task<string> CrearCitaAsync(string summary, string description, DateTime start, DateTime end, IEnumerable<string>? emailsInvitados = null);
        Task<IEnumerable<Event>> GetEventosProximosAsync(DateTime inicio, DateTime fin);
        Task<List<string>> GetTiemposDisponiblesAsync(DateTime fecha);
    }
}
