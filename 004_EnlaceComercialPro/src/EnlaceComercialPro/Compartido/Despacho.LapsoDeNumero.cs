/*
 * Piece of Despacho moved out of Despacho.Sistema.cs (cut there, one member per file): LapsoDeNumero, needed by
 * WhatsAppRelayClient.
 */
internal static partial class Despacho
{
    /// <summary>
    /// Units by selector: 0 and unlisted are seconds, 1 minutes, 2 milliseconds, 3 hours and 4
    /// days. For example, 90 with selector 1 is one hour thirty minutes, but with selector 0 only a
    /// minute and a half.
    /// </summary>
    internal static System.TimeSpan LapsoDeNumero(double a, int b) => b switch { 0 => System.TimeSpan.FromSeconds(a), 1 => System.TimeSpan.FromMinutes(a), 2 => System.TimeSpan.FromMilliseconds(a), 3 => System.TimeSpan.FromHours(a), 4 => System.TimeSpan.FromDays(a), _ => System.TimeSpan.FromSeconds(a) };
}
