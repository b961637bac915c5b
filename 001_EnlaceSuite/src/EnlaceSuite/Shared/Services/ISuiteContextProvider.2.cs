namespace EnlaceSuite.Shared.Services;

/// <summary>
/// Per-request data that drives menu visibility, stub marking and highlighting.
/// </summary>
public interface ISuiteContextProvider
{
    string AppActual { get; }
    IReadOnlyCollection<string> Permisos { get; }
    IReadOnlyCollection<string> Roles { get; }
    string UrlActual { get; }
}
