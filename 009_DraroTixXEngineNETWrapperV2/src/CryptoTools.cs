using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Proporciona herramientas de cifrado.
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	public class CryptoTools : ICryptoTools, IDisposable
	{
		/// <summary>
		/// Obtiene o establece la llave privada de AES para encriptar y desencriptar.
		/// </summary>
		public string AES_PrivateKey
		{ 
			get 
			{
				string str = string.Empty;

				using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HKLM_COMERCIALSP))
				{
					// When the subkey or name is missing, the fixed text below is returned instead
					// of a registry value; a named but missing value makes ToString throw on null.
					if (key != null && !string.IsNullOrWhiteSpace(_privateKeyRegistryKeyName))
						str = key.GetValue(_privateKeyRegistryKeyName).ToString();
					else
						str = "YOUR_BASE64_AES_256_KEY";
				}
				return str;
			}
			set
			{
				// Opening HKLM for writing usually requires administrator rights; a missing subkey is
				// created, and if the name is missing, nothing is written and no error is raised.
				using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(HKLM_COMERCIALSP))
				{
					if (key != null && !string.IsNullOrWhiteSpace(_privateKeyRegistryKeyName))
						key.SetValue(_privateKeyRegistryKeyName, value);
				}
			}
		}

		/// <summary>
		/// The path names WOW6432Node explicitly, so 32-bit and 64-bit processes both resolve to
		/// this same subkey.
		/// </summary>
		const string HKLM_COMERCIALSP = @"SOFTWARE\WOW6432Node\Computación en Acción, SA CV\LORLEREL I COMERCIAL SP";
		string _privateKeyRegistryKeyName = string.Empty;

		// Crea las configuraciones del objeto Aes.
		private Aes CreateAes(string privateKeyRegistryKeyName)
		{
			Aes aes = Aes.Create();

			aes.Mode = CipherMode.CBC;
			aes.Padding = PaddingMode.PKCS7;
			aes.KeySize = 256;
			aes.BlockSize = 128;

			// The name must be set before AES_PrivateKey is read, since the getter uses this field
			// to pick the registry value.
			_privateKeyRegistryKeyName = privateKeyRegistryKeyName;
			// The key must decode to 32 bytes to match KeySize 256; any other valid AES length
			// silently changes the key size.
			aes.Key = Convert.FromBase64String(AES_PrivateKey);

			return aes;
		}

		/// <summary>
		/// Crea una llave privada para para AES y la almacena en el Registry de Windows.
		/// </summary>
		/// <param name="privateKeyRegistryKeyName">Nombre de la key en el registry.</param>
		/// <param name="errorMessage">Mensaje de error en caso de que la operación retorne falso.</param>
		/// <returns>True si se creó e inscribió la llave. False si no, se debe verificar el error en <paramref name="errorMessage"/>.</returns>
		public bool CreateAESPrivateKey(string privateKeyRegistryKeyName, out string errorMessage)
		{
			bool keyCreated = false;
			errorMessage = string.Empty;

			try
			{
				string base64PrivateKey = string.Empty;

				using (Aes aes = Aes.Create())
				{
					aes.Mode = CipherMode.CBC;
					aes.Padding = PaddingMode.PKCS7;
					aes.KeySize = 256;
					aes.BlockSize = 128;
					aes.GenerateKey();

					base64PrivateKey = Convert.ToBase64String(aes.Key);

					_privateKeyRegistryKeyName = privateKeyRegistryKeyName;
					// CreateAESPrivateKey returns true even when the setter wrote nothing because
					// the name was empty.
					AES_PrivateKey = base64PrivateKey;
					 
					keyCreated = true;
				}
			}
			catch (Exception ex)
			{
				errorMessage = ex.Message;
			}

			return keyCreated;
		}

		/// <summary>
		/// Desencriptar texto con el algoritmo AES.
		/// </summary>
		/// <param name="privateKeyRegistryKeyName">Nombre de la llave a obtener del registry.</param>
		/// <param name="textToDecrypt">Texto en formato Base64 que se desencriptará.</param>
		/// <returns>Texto desencriptado.</returns>
		public string DecryptTextWithAES(string privateKeyRegistryKeyName, string textToDecrypt)
		{
			byte[] base64text = Convert.FromBase64String(textToDecrypt);

			string text = null;

			using (Aes aes = CreateAes(privateKeyRegistryKeyName))
			{
				// The first 16 bytes are the IV written by EncryptTextWithAES; input shorter than
				// 16 bytes leaves an invalid IV and the assignment throws.
				aes.IV = base64text.Take(16).ToArray();
				// The rest is the CBC ciphertext; a length that is not a multiple of 16, or a
				// wrong key, makes PKCS7 unpadding fail while reading.
				byte[] cipherText = base64text.Skip(16).ToArray();

				using (ICryptoTransform decryptor = aes.CreateDecryptor())
				{
					using (MemoryStream ms = new MemoryStream(cipherText))
					{
						using (CryptoStream cs = new CryptoStream(ms, decryptor, CryptoStreamMode.Read))
						{
							using (StreamReader sr = new StreamReader(cs))
							{
								text = sr.ReadToEnd();
							}
						}
					}
				}
			}

			return text;
		}

		/// <summary>
		/// Liberar los recursos asociados al objeto en memoria.
		/// </summary>
		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}
		
		/// <summary>
		/// Encriptar texto con el algoritmo AES.
		/// </summary>
		/// <param name="privateKeyRegistryKeyName">Nombre de la llave a obtener del registry.</param>
		/// <param name="textToEncrypt">Texto que se encriptará.</param>
		/// <returns>Texto encriptado en formato Base64.</returns>
		public string EncryptTextWithAES(string privateKeyRegistryKeyName, string textToEncrypt)
		{
			byte[] encrypted = null;

			using (Aes aes = CreateAes(privateKeyRegistryKeyName))
			{
				// A fresh random IV per call means the same text encrypts to different outputs.
				aes.GenerateIV();
				using (ICryptoTransform encryptor = aes.CreateEncryptor())
				{
					using (MemoryStream ms = new MemoryStream())
					{
						using (CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
						{
							using (StreamWriter sr = new StreamWriter(cs))
							{
								sr.Write(textToEncrypt);
							}
							// Reading the stream after the writer is disposed captures the final
							// padded block, because disposing the writer also disposes the
							// CryptoStream and flushes it.
							byte[] cipherText = ms.ToArray();

							// Output layout is IV (16 bytes) followed by ciphertext, e.g. 5 text
							// bytes pad to 16, giving 32 bytes and 44 Base64 characters.
							// DecryptTextWithAES relies on this layout.
							encrypted = aes.IV.Concat(cipherText).ToArray();
						}
					}
				}
			}

			return Convert.ToBase64String(encrypted);
		}
	}
}
