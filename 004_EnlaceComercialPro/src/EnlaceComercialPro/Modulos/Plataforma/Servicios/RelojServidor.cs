/*
 * Measures how far the local clock is from network time by sending NTP client requests over UDP
 * and reading the server's receive and transmit timestamps. RevisarAsync walks FuentesNtp in order
 * and calls DesfaseSegAsync for each one until a source answers. It stores the outcome in the
 * shared static Ultimo, which readers get without any network access. A failed source only moves
 * the loop on to the next one; when all of them fail, the stored Estado has no drift and carries
 * the last error text.
 */
using System.Net.Sockets;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Detecta si el reloj del servidor local está desfasado respecto a la hora real de
/// Internet (error SRVR-0006). Se apoya en el servicio de hora NTP de Microsoft
/// (time.windows.com), al que Windows también se encuentra sincronizado de forma
/// predeterminada, con un respaldo automático.
///
/// Diseño de seguridad: este monitor NUNCA toca el reloj del equipo ni lo sincroniza. Si
/// no puede consultar las fuentes remotas (sin red, firewall, servicio caído) devuelve un
/// estado "no comprobado" y el sistema continúa con normalidad. Sólo EVIDENCIA un
/// desfase cuando recibe una respuesta válida que lo confirma, nunca por falta de conexión.
/// </summary>
public static class RelojServidor
{
    /// <summary>
    /// Tolerancia en segundos. Un desfase menor se considera normal: incluye latencia de red e imprecisiones propias del reloj del equipo.
    /// </summary>
    public const int ToleranciaSeg = 60;

    /// <summary>
    /// Consultas NTP (RFC 5905) en orden de preferencia, usando SOLO la hora de red, nunca el reloj local. Con rotación: 
    /// cuando una fuente no responde (firewall, bloqueo regional o caída puntual), se intenta la siguiente en lugar de declarar "no comprobado" a la primera falla.
    /// 
    /// La primera es el servicio de hora de Microsoft, al que Windows sincroniza por defecto. 
    /// Al encabezar la lista es la principal, y las demás (NTP Pool) actúan como respaldo.
    /// </summary>
    private static readonly string[] FuentesNtp = ["time.windows.com", "0.pool.ntp.org", "pool.ntp.org"];

    /// <summary>
    /// Resultado de la última revisión calculada, o un estado vacío (sin comprobar) si aún no se ha realizado ninguna. Consulta *sin* red, así que el panel lee siempre aquí.
    /// </summary>
    public static Estado? Ultimo { get; private set; } = new Estado(null, null, null, null);

    /// <summary>
    /// Resultado de una revisión. RevisadoUtc indica cuándo se hizo y Correcto:
    ///   true  : relojes alineados dentro de la tolerancia.
    ///   false : se obtuvo la hora de Internet y existe un desfase real.
    ///   null  : no se pudo comprobar (no se mide; no implica problema con el reloj).
    /// </summary>
    public sealed record Estado(DateTime? RevisadoUtc, double? DesfaseSeg, string? Fuente, string? Error)
    {
        /// <summary>
        /// Correcto is derived from DesfaseSeg alone and uses the absolute value, so drift in
        /// either direction counts: 42.0 or -60.0 give true, 75.3 gives false, and a null drift
        /// gives null.
        /// </summary>
        public bool? Correcto => DesfaseSeg is { } d ? Math.Abs(d) <= ToleranciaSeg : null;
    }

    /// <summary>
    /// Desfase en segundos del reloj local respecto al de Internet: positivo si el equipo
    /// adelanta, negativo si atrasa (misma convención que <see cref="Estado.DesfaseSeg"/>).
    /// Mide el desfase a partir de la hora de red, aislando la latencia de ida y vuelta.
    /// </summary>
    public static async Task<double> DesfaseSegAsync(string host, int timeoutMs = 3000, CancellationToken ct = default)
    {
        // A 48-byte packet with every field except the first byte zeroed is enough for a client
        // request.
        var paquete = new byte[48];
        paquete[0] = 0x1B; // LI=0, VN=3, Mode=3 (cliente)

        using var udp = new UdpClient();
        udp.Connect(host, 123);
        // t1 is taken just before sending so that t1 and t4 bracket the round trip used in the
        // offset formula.
        var t1 = DateTime.UtcNow;
        await udp.SendAsync(paquete, paquete.Length);

        var recibir = udp.ReceiveAsync();
        // The receive is raced against a delay; if the delay finishes first, the request is
        // treated as unanswered and an exception is thrown, which RevisarAsync turns into trying
        // the next source.
        var completada = await Task.WhenAny(recibir, Task.Delay(timeoutMs, ct));
        if (completada != recibir)
            throw new TimeoutException($"{host}: sin respuesta NTP.");
        var t4 = DateTime.UtcNow;
        var respuesta = recibir.Result.Buffer; // se consume en el cálculo de offset de abajo.

        // Timestamps are read up to byte 47, so shorter replies are rejected before any indexing.
        if (respuesta.Length < 48)
            throw new InvalidOperationException("Respuesta NTP demasiado corta.");

        static DateTime LeerMarcaTiempo(int i, byte[] r)
        {
            // Each timestamp is eight big-endian bytes: a 32-bit count of whole seconds followed
            // by a 32-bit binary fraction of a second.
            ulong segundos = ((ulong)r[i] << 24) | ((ulong)r[i + 1] << 16) | ((ulong)r[i + 2] << 8) | r[i + 3];
            ulong fraccion = ((ulong)r[i + 4] << 24) | ((ulong)r[i + 5] << 16) | ((ulong)r[i + 6] << 8) | r[i + 7];
            // Época NTP (1900-01-01 UTC) + segundos + fracción / 2^32 s.
            return new DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
                .AddSeconds(segundos + fraccion / 4294967296.0);
        }
        var t2 = LeerMarcaTiempo(32, respuesta); // Receive Timestamp (servidor)
        var t3 = LeerMarcaTiempo(40, respuesta); // Transmit Timestamp (servidor)
        // An all-zero or otherwise very early transmit timestamp decodes near 1900 and is rejected
        // here instead of producing a huge false drift.
        if (t3.Year < 1972)
            throw new InvalidOperationException("Hora de red inválida.");

        // Offset: cuánto adelanta el local respecto al de red = -((t2-t1)+(t3-t4))/2.
        // (Se evita la negación del TimeSpan completo por el hueco -TimeSpan.MinValue.)
        var offset = -((t2 - t1) + (t3 - t4)).TotalSeconds / 2.0;
        // Example: with t1=10.0, t2=15.1, t3=15.2 and t4=10.3, the sum is (5.1 + 4.9) = 10, halved
        // to 5 and negated to -5, so the local clock is 5 s behind the server and the symmetric
        // 0.2 s of network delay cancels out.
        return offset;
    }

    /// <summary>
    /// Revisa el desfase probando las fuentes en orden hasta una que responda. No lanza excepciones: un fallo de comprobación no es un problema del host.
    /// </summary>
    public static async Task<Estado> RevisarAsync(CancellationToken ct = default)
    {
        // Only the message from the last failing source survives, and it goes into the
        // inconclusive Estado.
        string? ultimoError = null;
        foreach (var fuente in FuentesNtp)
        {
            try
            {
                // The default 3000 ms timeout applies to each source separately, so a full pass
                // where all three time out waits about 9 seconds.
                var d = await DesfaseSegAsync(fuente, ct: ct);
                // Drift is rounded to one decimal before it is stored, so 60.04 becomes 60.0 and
                // counts as within tolerance; Ultimo is replaced at the same moment the result is
                // returned.
                return Ultimo = new Estado(DateTime.UtcNow, Math.Round(d, 1), fuente, null);
            }
            catch (Exception ex)
            {
                // Esta fuente falló (bloqueada, demorada, caída): probar la siguiente.
                ultimoError = $"{fuente}: {ex.Message}";
            }
        }
        // With a null drift, Correcto is null, so readers see "not checked" rather than a
        // misaligned clock.
        return Ultimo = new Estado(DateTime.UtcNow, null, null, "Comprobación no concluyente (" + ultimoError + ").");
    }
}
