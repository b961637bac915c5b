/*
 * Writes log lines from every category into one daily text file under the common application data
 * folder, and prunes old files after each message. FileLoggerProvider creates one FileLogger per
 * category, and all instances share a single static lock so their appends do not interleave.
 */
namespace EnlaceComercialPro.Services;

public class FileLogger : Microsoft.Extensions.Logging.ILogger
{
    private readonly string _categoryName;
    private readonly string _logDir;
    private static readonly object _lock = new object();

    public FileLogger(string categoryName)
    {
        _categoryName = categoryName;
        // Ubicacion por defecto para servicios y logs del sistema
        _logDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "logs");
        System.IO.Directory.CreateDirectory(_logDir);
    }

    public IDisposable? BeginScope<TState>(TState state) => null;

    /// <summary>
    /// Messages below Information, such as the Debug entries written during company discovery, are
    /// dropped.
    /// </summary>
    public bool IsEnabled(Microsoft.Extensions.Logging.LogLevel logLevel) => logLevel >= Microsoft.Extensions.Logging.LogLevel.Information;

    public void Log<TState>(Microsoft.Extensions.Logging.LogLevel logLevel, Microsoft.Extensions.Logging.EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
    {
        if (!IsEnabled(logLevel)) return;

        // The file name comes from the local date at the moment of writing, so a message logged
        // just after midnight starts a new file.
        string logFile = System.IO.Path.Combine(_logDir, $"ecp_{DateTime.Now:yyyy-MM-dd}.log");
        string msg = $"[{DateTime.Now:HH:mm:ss}] [{logLevel}] [{_categoryName}] {formatter(state, exception)}";
        if (exception != null)
        {
            // Only the exception's type name and message are added, not its stack trace or inner
            // exceptions.
            msg += $"\n  → {exception.GetType().Name}: {exception.Message}";
        }

        lock (_lock)
        {
            try 
            { 
                // Write failures are swallowed, so logging never throws into the calling code.
                System.IO.File.AppendAllText(logFile, msg + Environment.NewLine); 
            } 
            catch { }
        }

        // Eliminar logs antiguos (>30 dias)
        try
        {
            var files = System.IO.Directory.GetFiles(_logDir, "ecp_*.log");
            foreach (var f in files)
            {
                // Pruning runs on every logged message and compares each file's creation time with
                // the current time minus 30 days. A file created 31 days ago is deleted on the
                // next call.
                if (System.IO.File.GetCreationTime(f) < DateTime.Now.AddDays(-30))
                    System.IO.File.Delete(f);
            }
        }
        catch { }
    }
}

public class FileLoggerProvider : Microsoft.Extensions.Logging.ILoggerProvider
{
    public Microsoft.Extensions.Logging.ILogger CreateLogger(string categoryName) => new FileLogger(categoryName);

    public void Dispose() { }
}
