/*
 * The line log controllers write a caught failure to (PipelineController): one line on standard
 * error with the UTC time. Written from its callers.
 */
namespace EnlaceComercialPro;

public static class SysLogger
{
    public static void Log(string linea) => Console.Error.WriteLine($"{DateTime.UtcNow:O} {linea}");
}
