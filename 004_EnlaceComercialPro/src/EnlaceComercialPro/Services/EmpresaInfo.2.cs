namespace EnlaceComercialPro.Services;

/// <summary>
/// DisplayName and IsActive are always present. The other fields may be null.
/// </summary>
public record EmpresaInfo(
    string? DbName,
    string DisplayName,
    string? Rfc,
    bool IsActive,
    string? DataSource);
