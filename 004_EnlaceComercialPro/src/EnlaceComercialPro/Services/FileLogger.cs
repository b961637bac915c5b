/*
 * Implements ILogger by appending each Warning-or-higher entry as one line to a file named for the
 * local date under the common application data folder. FileLoggerProvider creates one instance per
 * category. Every entry also sweeps the folder and deletes matching files older than DiasRetencion
 * days. Failures while writing or purging are swallowed.
 */
namespace EnlaceComercialPro.Services;

public class FileLogger : ILogger
{
    /// <summary>
    /// The lock is static so that loggers of every category, which share the daily file, append one
    /// at a time.
    /// </summary>
    private static readonly object _lock = new();
    private readonly string _categoryName;
    private readonly string _logDir;

    // Días que se conserva cada fichero de log antes de purgarlo.
    private const int DiasRetencion = 30;

    public FileLogger(string categoryName)
    {
        _categoryName = categoryName;
        _logDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), D.Sv("h5p0m3z"), D.Sv("0y05r1mb0x17mM"));
        // This runs on every construction, and CreateDirectory does nothing when the folder
        // already exists.
        Directory.CreateDirectory(_logDir);
    }

    public IDisposable? BeginScope<TState>(TState state) where TState : notnull => null;
    public bool IsEnabled(LogLevel logLevel) => logLevel >= LogLevel.Warning;

    public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
    {
        if (!IsEnabled(logLevel)) return;

        var logFile = Path.Combine(_logDir, $"errores-{DateTime.Now:yyyy-MM-dd}.log");
        var line = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] [{logLevel}] [{_categoryName}] {formatter(state, exception)}";
        if (exception != null)
        {
            // Only the exception's type name and message are added; the stack trace and inner
            // exceptions are not written.
            line += $" | {exception.GetType().Name}: {exception.Message}";
        }

        // Escritura en serie compartida entre todos los FileLogger; un fallo de escritura
        // nunca propaga.
        lock (_lock)
        {
            try { File.AppendAllText(logFile, line + Environment.NewLine); } catch { }
        }

        // Purga de los logs más antiguos que la retención.
        try
        {
            foreach (var file in Directory.GetFiles(_logDir, D.Sv("3F7m")))
            {
                // A file last written 31 days ago falls before now minus 30 days and is deleted.
                if (File.GetLastWriteTime(file) < DateTime.Now.AddDays(-DiasRetencion))
                {
                    File.Delete(file);
                }
            }
        }
        catch { }
    }
}

public class FileLoggerProvider : ILoggerProvider
{
    /// <summary>
    /// Each call builds a new FileLogger, so the directory is checked and created again for every
    /// category requested.
    /// </summary>
    public ILogger CreateLogger(string categoryName) => new FileLogger(categoryName);
    public void Dispose() { }
}
