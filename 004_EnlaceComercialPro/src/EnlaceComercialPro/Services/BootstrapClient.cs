/*
 * Plain mutable data holders with no logic: a request object, and a result that nests detected
 * database names and named pass/fail checks.
 */
namespace EnlaceComercialPro.Services;

using System.Net.Http;
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.Json.Serialization;

public class BootstrapRequest
{
    /// <summary>
    /// Starts empty rather than null; the three optional fields stay null until set.
    /// </summary>
    public string SaPassword { get; set; } = "";
    public string? ServerInstance { get; set; }
    public string? InitialDatabase { get; set; }
    public string? EcpAppLoginName { get; set; }
}

public class BootstrapResult
{
    public bool Success { get; set; }
    public string? EcpAppLogin { get; set; }
    public BdsDetectadas? BdsDetectadas { get; set; }
    /// <summary>
    /// Both lists start empty, so an unfilled result enumerates zero items rather than null.
    /// </summary>
    public List<string> Steps { get; set; } = new();
    public List<ValidationResult> Validations { get; set; } = new();
    public string? Error { get; set; }
}

public class BdsDetectadas
{
    public List<string> BritevexDbs { get; set; } = new();
    public string? CrmDb { get; set; }
    public List<string> ContabilidadDbs { get; set; } = new();
}

public class ValidationResult
{
    public string Name { get; set; } = "";
    public bool Passed { get; set; }
    public string? Error { get; set; }
}
