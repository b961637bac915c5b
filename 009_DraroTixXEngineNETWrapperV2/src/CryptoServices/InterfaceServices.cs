/*
 * Internal contracts for the CryptoRSA strategy tables: symmetric encryption with a raw key, and
 * asymmetric encryption with RSA public parameters.
 */
using System.Security.Cryptography;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
    interface ISymmetricEncryption
    {
        byte[] Encrypt(byte[] toEncrypt, byte[] key);
    }    
    interface IRSAEncryption
    {
        byte[] Encrypt(byte[] toEncrypt, RSAParameters publicKey);
    }
}
