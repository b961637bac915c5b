/*
 * Issues and redeems random download tickets for the app package, kept in a process-wide
 * dictionary mapping each ticket to its expiry and use count. Emitir and Usar wrap AgregarTicket
 * and UsarTicket, which take the current UTC time as a parameter.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Tickets de descarga de la APK. Se guardan en memoria (un
// ConcurrentDictionary) con su vencimiento y la cantidad de usos.
//
// Vigencia por alcance: la app (10 min) y el admin (un día).
public static class TicketsDescargaApk
{
    public const int LargoTicket = 48;
    public const int MaxUsos = 3;
    public const int MinutosApp = 10;
    public const int MinutosAdmin = 1440;
    private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, (DateTime Vence, int Usos)>
        _tickets = new();

    // Techo de tickets guardados: si se supera, se vacía todo.
    public const int MaxTickets = 2000;

    public const string MsgVencido = "El enlace de descarga venció o ya se usó. " +
        "Vuelve a tocar \"Buscar actualización\" en la app.";
    public const string MsgSinVersion = "No hay una versión publicada de la app.";

    public static string Emitir(int minutos = MinutosApp)
        => AgregarTicket(minutos, DateTime.UtcNow);

    internal static string AgregarTicket(int minutos, DateTime ahoraUtc)
    {
        // Each issue first sweeps expired tickets; if more than MaxTickets still remain, all of
        // them are dropped, live ones included.
        foreach (var k in _tickets.Where(k => k.Value.Vence <= ahoraUtc).Select(k => k.Key).ToList())
            _tickets.TryRemove(k, out _);
        if (_tickets.Count > MaxTickets) _tickets.Clear(); // cinturón de seguridad

        // LargoTicket / 2 = 24 random bytes become 48 lowercase hex characters, matching the
        // length check in UsarTicket.
        string t = Convert.ToHexString(
            System.Security.Cryptography.RandomNumberGenerator.GetBytes(LargoTicket / 2)).ToLowerInvariant();
        // Lifetime is clamped to 1–525,600 minutes, so 0 becomes 1 minute and MinutosAdmin (1440)
        // stays one day.
        _tickets[t] = (ahoraUtc.AddMinutes(Math.Clamp(minutos, 1, 525_600)), 0);
        return t;
    }

    // Consume un uso del ticket. Devuelve false si no existe, venció o se
    // gastaron sus usos; en el éxito el ticket sigue vivo hasta completar
    // MaxUsos descargas (el TryUpdate evita que dos peticiones gasten el
    // mismo uso).
    public static bool Usar(string ticket) => UsarTicket(ticket, DateTime.UtcNow);

    internal static bool UsarTicket(string ticket, DateTime ahoraUtc)
    {
        // A ticket counts only while its expiry is later than now; with MaxUsos 3, the third
        // successful use brings Usos to 3 and every later use fails.
        if (string.IsNullOrEmpty(ticket) || ticket.Length != LargoTicket) return false;
        if (!_tickets.TryGetValue(ticket, out var fila)) return false;
        if (fila.Vence <= ahoraUtc) return false;
        if (fila.Usos >= MaxUsos) return false;
        // TryUpdate succeeds only if the entry still equals the value just read, so a competing
        // use returns false instead of retrying.
        return _tickets.TryUpdate(ticket, (fila.Vence, fila.Usos + 1), fila);
    }
}
