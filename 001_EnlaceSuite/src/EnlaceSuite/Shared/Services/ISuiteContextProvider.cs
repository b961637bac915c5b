/*
 * Declares getter-only members, so consumers can read the current context through this interface
 * but cannot set it.
 */
using System.Collections.Generic;

namespace EnlaceSuite.Shared.Services;

/// <summary>
/// Contexto de la suite proveido por el host.
/// Per-request data that drives menu visibility, stub marking and highlighting.
/// </summary>
public interface ISuiteContextProvider
{
    string AppActual { get; }
    string UrlActual { get; }
    IReadOnlyCollection<string> Roles { get; }
    IReadOnlyCollection<string> Permisos { get; }
}
