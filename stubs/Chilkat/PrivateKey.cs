// Stand-in for Chilkat.PrivateKey (commercial, not served): loads an encrypted PKCS#8 key with BouncyCastle.
using System;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;

namespace Chilkat
{
    public class PrivateKey
    {
        internal AsymmetricKeyParameter Key { get; private set; }

        public string LastErrorText { get; private set; } = "";

        public bool LoadPkcs8Encrypted(byte[] data, string password)
        {
            try
            {
                Key = PrivateKeyFactory.DecryptKey(password.ToCharArray(), data);
                // On success this stub leaves LastErrorText empty, whereas Chilkat fills it with a
                // call log even when the call succeeds.
                LastErrorText = "";
                return true;
            }
            catch (Exception ex)
            {
                Key = null;
                LastErrorText = "LoadPkcs8Encrypted: " + ex.Message;
                return false;
            }
        }
    }
}
