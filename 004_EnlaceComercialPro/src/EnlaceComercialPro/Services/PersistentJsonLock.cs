/*
 * PersistentJsonLock and its releaser, moved from the excluded PersistentConfigRotator.cs (the built
 * copy of the rotator is PersistentConfigRotator.ConexionIBC.cs), so that the lock stands in the build.
 */
namespace EnlaceComercialPro.Services;

/// <summary>
/// Serializa el ciclo lectura-modificacion-escritura de appsettings.json. Es el
/// punto unico por el que pasan PersistentConfigRotator.RotateConexionIBC y los
/// demas escritores de ese archivo.
///
/// Semaforo de proceso (SemaphoreSlim(1,1)). El timeout default es 15 s.
/// </summary>
public static class PersistentJsonLock
{
    /// <summary>
    /// One slot shared by the sync and async acquirers; a SemaphoreSlim orders callers inside this
    /// process only.
    /// </summary>
    private static readonly SemaphoreSlim _lock = new(1, 1);

    /// <summary>
    /// Adquiere el lock esperando hasta un maximo de timeoutMs milisegundos.
    /// Lanza TimeoutException si no se adquiere a tiempo. El resultado libera el
    /// lock al hacer Dispose.
    /// </summary>
    public static async Task<IDisposable> AdquirirAsync(int timeoutMs = 15000)
    {
        // WaitAsync reports a timeout by returning false, and the slot is not taken then, so
        // nothing is handed back to release.
        if (!await _lock.WaitAsync(timeoutMs).ConfigureAwait(false))
        {
            throw new TimeoutException($"PersistentJsonLock: timeout de {timeoutMs} ms esperando el lock de escritura de appsettings.json (otra llamada esta en curso).");
        }
        return new PersistentJsonLockReleaser(_lock);
    }

    /// <summary>
    /// Variante sincrona de AdquirirAsync con el mismo lock y el mismo timeout default.
    /// </summary>
    public static IDisposable Adquirir(int timeoutMs = 15000)
    {
        if (!_lock.Wait(timeoutMs))
        {
            throw new TimeoutException($"PersistentJsonLock: timeout de {timeoutMs} ms esperando el lock de escritura de appsettings.json (otra llamada esta en curso).");
        }
        return new PersistentJsonLockReleaser(_lock);
    }
}

/// <summary>
/// Release del SemaphoreSlim de PersistentJsonLock. Idempotente (Interlocked.Exchange).
/// </summary>
internal sealed class PersistentJsonLockReleaser : IDisposable
{
    /// <summary>
    /// Cleared on the first Dispose so later calls have nothing to release.
    /// </summary>
    private SemaphoreSlim? _semaphore;

    public PersistentJsonLockReleaser(SemaphoreSlim s)
    {
        _semaphore = s;
    }

    public void Dispose()
    {
        // Exchange makes the release happen once even if Dispose runs twice or concurrently. A
        // second Release would push the count past its maximum of one and throw
        // SemaphoreFullException.
        Interlocked.Exchange(ref _semaphore, null)?.Release();
    }
}
