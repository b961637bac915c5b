/*
 * Holds the name, email, company, phone and RFC given at trial sign-up, all defaulting to empty.
 */
namespace EnlaceComercialPro.Services;

public class TrialRegistration
{
    public string Name { get; set; } = string.Empty;
    public string Email { get; set; } = string.Empty;
    public string Company { get; set; } = string.Empty;
    public string Phone { get; set; } = string.Empty;
    public string Rfc { get; set; } = string.Empty;
}
