/*
 * Written from its caller (Despacho.CifradoRespaldo: selector 1 encrypts, the others decrypt; the three arrays come
 * in the order data, key, IV): AES in CBC mode with PKCS7 padding over the given key and IV.
 */
internal static class ReglasRespaldoCifrado
{
    internal static byte[] Cifrar(byte[] datos, byte[] clave, byte[] iv)
    {
        using var aes = System.Security.Cryptography.Aes.Create();
        aes.Key = clave;
        return aes.EncryptCbc(datos, iv);
    }

    internal static byte[] Decifrar(byte[] datos, byte[] clave, byte[] iv)
    {
        using var aes = System.Security.Cryptography.Aes.Create();
        aes.Key = clave;
        return aes.DecryptCbc(datos, iv);
    }
}
