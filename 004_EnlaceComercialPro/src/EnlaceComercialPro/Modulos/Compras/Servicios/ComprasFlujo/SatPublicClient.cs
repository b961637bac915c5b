/*
 * Client of the outside SAT public CFDI-status service that ComprasFlujoController's CfdisPendientes piece calls
 * (`new SatPublicClient().ConsultarAsync(uuid)`), written from its callers: a GET of
 * {Sat:ConsultaPublicaUrl}/{uuid} over HttpClient whose JSON reply carries the fields the callers
 * read (SatConsultaResult). The base address comes from the setting; with no setting, or on a
 * non-success reply, the answer is null, which the callers treat as "SAT did not answer".
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras;

public sealed class SatPublicClient
{
    private static readonly HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(30) };
    private static readonly JsonSerializerOptions _json = new() { PropertyNameCaseInsensitive = true };

    private readonly string? _baseUrl = EnlaceComercialPro.Services.Maestra.BaseMaestra.Config?["Sat:ConsultaPublicaUrl"];

    public async Task<SatConsultaResult?> ConsultarAsync(string uuid)
    {
        if (string.IsNullOrWhiteSpace(_baseUrl)) return null;
        using var resp = await _http.GetAsync(_baseUrl.TrimEnd('/') + "/" + Uri.EscapeDataString(uuid.Trim()));
        if (!resp.IsSuccessStatusCode) return null;
        return await resp.Content.ReadFromJsonAsync<SatConsultaResult>(_json);
    }
}

/// <summary>Estatus fiscal de un CFDI según el servicio público del SAT: solo los campos que leen los llamadores.</summary>
public sealed class SatConsultaResult
{
    public string? CfdiStatus { get; set; }
    public string? ValidationStatus { get; set; }
    public string? CancellationStatus { get; set; }
    public bool IsCancelled { get; set; }
    public bool IsVigente { get; set; }
    public string? Efecto { get; set; }
    public string? IssuerRfc { get; set; }
    public string? IssuerName { get; set; }
    public string? ReceiverRfc { get; set; }
    public string? ReceiverName { get; set; }
    public decimal? Total { get; set; }
    public decimal? SubTotal { get; set; }
    public decimal? TaxBaseIVA { get; set; }
    public decimal? IvaSobretasa { get; set; }
    public DateTime? IssueDate { get; set; }
    public DateTime? CertificationDate { get; set; }
}
