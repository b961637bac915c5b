using System;
using System.Linq;
using System.Text;

namespace DormeZa.WopenConfiguration
{
    public class Tools
    {
        public string AdjustConnString(string connString)
        {
            string result = null;
            try
            {
                // Empty segments from ';;' or a trailing ';' are dropped and each kept one gets a
                // ';' appended, so "Server=a;;Password=p" yields "Server=a;Password=decoded;".
                // With no kept segment, null is returned.
                string[] elem = connString.Split(';');
                foreach (string txt in elem)
                {
                    if (!string.IsNullOrEmpty(txt))
                    {
                        // Only the first '=' splits, so any '=' padding in a Base64 value stays
                        // inside value. Without '=', value is null.
                        var (key, value, rest) = txt.Split(new[] { '=' }, 2);
                        // The match is case-sensitive, so "password" is copied unchanged.
                        if (key.Equals("Password"))
                        {
                            string decrypted = string.Format("Password={0}", Decrypt(Encoding.Default.GetString(System.Convert.FromBase64String(value))));
                            result += string.Format("{0};", decrypted);
                        }
                        else
                        {
                            result += string.Format("{0};", txt);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            

            return result;
        }

        private string Decrypt(string lineToDecrypt)
        {
            byte[] asciiBytes = Encoding.Default.GetBytes(lineToDecrypt);
            byte[] decryptedBytes = new byte[lineToDecrypt.Length];
            int ctr = 0;

            foreach (byte encryptedByte in asciiBytes)
            {
                byte decryptedByte;
                // Example: 55 becomes 65; bytes above 245 wrap around to low values.
                if (encryptedByte == 127)
                    decryptedByte = 42;     // * char
                else
                    decryptedByte = (byte)(encryptedByte + 10);

                decryptedBytes[ctr++] = decryptedByte;
            }

            string resString = Encoding.Default.GetString(decryptedBytes);
            if (resString.Length >= 3)
            {
                string key = resString.Substring(resString.Length - 3);
                if (key.Equals("**/"))
                    resString = resString.Substring(0, resString.Length - 3);
            }

            return resString;
        }

        private string Encrypt(string lineToEncrypt)
        {
            // Decrypt strips this marker after reversing the shift. Other bytes drop by ten, so 65
            // becomes 55.
            lineToEncrypt += "**/";
            byte[] asciiBytes = Encoding.Default.GetBytes(lineToEncrypt);
            byte[] encryptedBytes = new byte[lineToEncrypt.Length];
            int ctr = 0;

            foreach (byte asciiByte in asciiBytes)
            {
                byte encryptedByte;
                if (asciiByte == 42)
                    encryptedByte = 127;
                else
                    encryptedByte = (byte)(asciiByte - 10);

                encryptedBytes[ctr++] = encryptedByte;
            }

            return Encoding.Default.GetString(encryptedBytes);
        }
    }

    public static class Extensions
    {
        /// <summary>
        /// Missing items come back as default and the rest as an empty list, which is why a segment
        /// without '=' gets a null value.
        /// </summary>
        public static void Deconstruct<T>(this System.Collections.Generic.IList<T> list, out T first, out System.Collections.Generic.IList<T> rest)
        {
            first = list.Count > 0 ? list[0] : default(T);
            rest = list.Skip(1).ToList();
        }

        public static void Deconstruct<T>(this System.Collections.Generic.IList<T> list, out T first, out T second, out System.Collections.Generic.IList<T> rest) {
            first = list.Count > 0 ? list[0] : default(T);
            second = list.Count > 1 ? list[1] : default(T);
            rest = list.Skip(2).ToList();
        }
    }
}
