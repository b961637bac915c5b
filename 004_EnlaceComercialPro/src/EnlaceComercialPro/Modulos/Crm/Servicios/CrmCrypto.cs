using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Secrets the CRM keeps at rest (webhook signing secrets), written from WebhooksService: the program's
/// own "ENC:" cipher of secret settings (SecureConfigService), as CrmDbContext reads its connection.
/// </summary>
public static class CrmCrypto
{
    public static string Cifrar(string texto) => SecureConfigService.Encrypt(texto);

    public static string Descifrar(string cifrado) => SecureConfigService.Decrypt(cifrado);
}
