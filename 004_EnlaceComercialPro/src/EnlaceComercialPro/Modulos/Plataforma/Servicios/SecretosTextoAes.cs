/*
 * Secrets kept in the settings file: encrypted and decrypted with the program's settings cipher
 * (SecureConfigService). Written from its caller, CredencialesIntegracion.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class SecretosTextoAes
{
    public static string Cifrar(string texto) => SecureConfigService.Encrypt(texto);

    public static string? Descifrar(string texto) => SecureConfigService.Decrypt(texto);
}
