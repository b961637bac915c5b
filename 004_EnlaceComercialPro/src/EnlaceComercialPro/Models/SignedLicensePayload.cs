/*
 * Holds the fields of a signed licence payload as plain settable properties with no checks of
 * their own. Most fields have defaults, so a payload that omits them still yields empty strings
 * and lists, one user, no workers, not registered and not a trial.
 */
namespace EnlaceComercialPro.Models;

/// <summary>
/// Payload firmado mínimo de licencia.
/// </summary>
public class SignedLicensePayload
{
    public int v { get; set; }
    public string hwid { get; set; } = string.Empty;
    public string product { get; set; } = string.Empty;
    /// <summary>
    /// The default plan is not a literal but whatever nsj.dltz returns when the object is built;
    /// rfcMode gets its default the same way.
    /// </summary>
    public string plan { get; set; } = nsj.dltz(7844);

    public string clientName { get; set; } = string.Empty;
    public string licenseKey { get; set; } = string.Empty;
    public List<string> modules { get; set; } = new();
    public Dictionary<string, string> modulePayloads { get; set; } = new();
    public int maxUsers { get; set; } = 1;
    public int maxWorkers { get; set; } = 0;

    public bool registrado { get; set; } = false;

    public DateTime issuedAt { get; set; }
    public DateTime expiresAt { get; set; }
    public DateTime refreshBy { get; set; }
    public DateTime activatedAt { get; set; }

    public bool isTrial { get; set; } = false;
    public List<string> trialBlocked { get; set; } = new();

    // Capa de aceptación RFC (por sistema y total).
    public Dictionary<string, LicenseSistema> sistemas { get; set; }
    public List<LicenseExcedido> excedido { get; set; }

    /// <summary>
    /// Declared nullable yet initialized to an empty string, so it is null only when null is
    /// assigned.
    /// </summary>
    public string? rfc { get; set; } = string.Empty;

    public string rfcMode { get; set; } = nsj.dltz(6295);

    public List<string> rfcList { get; set; } = new();

    public string individualRfc { get; set; } = string.Empty;

    public bool forceUpdate { get; set; } = false;
    public string minRequiredVersion { get; set; } = string.Empty;
    public string globalMessage { get; set; } = string.Empty;

    public string distributor { get; set; } = string.Empty;
    public string distributorEmail { get; set; } = string.Empty;
    public string distributorPhone { get; set; } = string.Empty;

    public string nonce { get; set; } = string.Empty;
}
