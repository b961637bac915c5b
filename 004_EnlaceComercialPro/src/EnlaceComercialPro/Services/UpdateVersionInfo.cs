/*
 * Carries published update metadata read from JSON with lowercase property names; every property
 * is nullable, so an absent key leaves null.
 */
using System.Text.Json.Serialization;

namespace EnlaceComercialPro.Services;

/// <summary>Versión publicada con sus URLs y huella de seguridad.</summary>
public class UpdateVersionInfo
{
    [JsonPropertyName("version")]
    public string? Version { get; set; }

    [JsonPropertyName("url")]
    public string? Url { get; set; }

    [JsonPropertyName("sha256")]
    public string? Sha256 { get; set; }

    [JsonPropertyName("firma")]
    public string? Firma { get; set; }
}
