namespace EnlaceComercialPro;

/// <summary>
/// The portal's own clock as its callers use it (VerificadorHora, ComprasFlujoController): the computer's zone,
/// as ZonasHorarias reads "no zone stored".
/// </summary>
public static class AppTime
{
    public static TimeZoneInfo Zona => TimeZoneInfo.Local;

    public static DateTime EnUtc(DateTime utc) => DateTime.SpecifyKind(utc, DateTimeKind.Utc);

    public static DateTime Now() => TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, Zona);
}
