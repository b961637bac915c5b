/*
 * Encrypts and decrypts secret strings by handing each straight to SecureConfigService's Encrypt
 * and Decrypt.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro;

public static class CifradoSecretos
{
    public static string Cifrar(string texto) => SecureConfigService.Encrypt(texto);

    public static string Descifrar(string cifrado) => SecureConfigService.Decrypt(cifrado);
}
