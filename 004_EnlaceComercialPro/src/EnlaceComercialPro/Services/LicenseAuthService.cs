/*
 * Holds a license sign-up: the record carries the six input fields, and the result reports
 * validity, a pending code or key, code expiry, a masked email, a message and the license data.
 */
using System.Text.Json;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services;

public sealed record RegistroLicenciaEntrada(
    string Rfc,
    string RazonSocial,
    string Nombre,
    string Correo,
    string Celular,
    string Clave);

public sealed class RegistroLicenciaResultado
{
    public bool Valida { get; init; }
    public bool NecesitaCodigo { get; init; }
    public bool NecesitaClave { get; init; }
    public bool CodigoVencido { get; init; }
    public string CorreoEnmascarado { get; init; } = "";
    public string Mensaje { get; init; } = "";
    public LicenseInfo? Licencia { get; init; }
}
