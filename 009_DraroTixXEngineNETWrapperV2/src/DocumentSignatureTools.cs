using System;
using System.IO;
using System.Net.Http;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using DraroTix.XEngineNETWrapperV2.CacheServices;
using DraroTix.XEngineNETWrapperV2.CryptoServices;
using DraroTix.XEngineNETWrapperV2.DataContracts;
using Newtonsoft.Json;

namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Proporciona herramientas para la firma de documentos legales.
	/// Los datos de la identidad viajan cifrados con AES con una llave de sesión, envuelta con RSA-OAEP-256
	/// con la llave maestra del servicio de encriptación. Cada método regresa la respuesta del servicio
	/// o, si falla, el Error en formato Json.
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	public class DocumentSignatureTools : IDocumentSignatureTools, IDisposable
	{
		/// <summary>
		/// Envía la firma de documentos del usuario al servicio web de documentos legales.
		/// </summary>
		public string DocumentSignature(string appKeyToken, string identityId, string serialNumber, string rfc, string groupName, string userId, int signatureStatus)
		{
			return Send(appKeyToken, identityId, serialNumber, rfc, groupName, userId, signatureStatus, env => env.UrlAppLegalDocuments);
		}

		/// <summary>
		/// Consulta si hay documentos requeridos con el estatus de firma dado; con un archivo personalizado de documentos, regresa su contenido.
		/// </summary>
		public string AreThereAnyRequiredDocuments(string identityId, string serialNumber, string rfc, string groupName, int signatureStatus = 1)
		{
			return Send(null, identityId, serialNumber, rfc, groupName, null, signatureStatus, env => env.UseCustomDocumentsFile ? null : env.UrlBaseLegalDocuments + "/AreThereAnyRequiredDocuments");
		}

		/// <summary>
		/// Consulta si el usuario rechazó algún documento.
		/// </summary>
		public string AnyDocumentRejected(string appKeyToken, string identityId, string serialNumber, string rfc, string groupName, string userId)
		{
			return Send(appKeyToken, identityId, serialNumber, rfc, groupName, userId, null, env => env.UrlBaseLegalDocuments + "/AnyDocumentRejected");
		}

		/// <summary>
		/// Liberar los recursos asociados al objeto en memoria.
		/// </summary>
		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}

		private string Send(string appKeyToken, string identityId, string serialNumber, string rfc, string groupName, string userId, int? signatureStatus, Func<EnvironmentDocumentSignatureConfig, string> url)
		{
			Error error = null;
			string httpResult = string.Empty;
			try
			{
				var assemblyPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				DocumentSignatureConfig config = Configuration.Load(Path.Combine(assemblyPath, "xengineNETWrapperV2Config.json")).DocumentSignature;
				EnvironmentDocumentSignatureConfig env = config.ActiveEnvironment == nameof(config.QA) ? config.QA : config.TestDev;

				// Sin URL, la respuesta es el archivo personalizado de documentos.
				string target = url(env);
				if (target == null)
					return File.ReadAllText(env.CustomDocumentsFilePath);

				// El token de una aplicación web ya autenticada reemplaza al del llamador.
				string token = env.IsAccessTokenFromWebApp || appKeyToken == null ? env.AppKeyToken : appKeyToken;

				var cache = new PersistentCacheService(Path.Combine(assemblyPath, "xengineNETWrapperV2Cache.json"));
				string cacheKey = "MasterKey|" + env.UrlBaseCryptoService;
				string masterKey = cache.Get(cacheKey);
				if (masterKey == null)
				{
					masterKey = new CryptoService().GetMasterKeyBritevexNube(env.UrlBaseCryptoService, token, out error);
					if (error != null)
						return JsonConvert.SerializeObject(error);
					cache.Set(cacheKey, masterKey, 3600);
				}

				// La llave maestra es el PEM de la llave pública en Base64.
				byte[] sessionKey = CryptoRSA.GenerateSessionKey();
				Func<string, string> encrypt = text => Convert.ToBase64String(CryptoRSA.Encrypt(Encoding.UTF8.GetBytes(text ?? string.Empty), sessionKey));
				var data = new EncryptedData
				{
					IdentityId = encrypt(identityId),
					LicenseId = encrypt(serialNumber),
					RFC = encrypt(rfc),
					UserId = encrypt(userId),
					TransportKey = Convert.ToBase64String(CryptoRSA.WrapKey(sessionKey, Encoding.UTF8.GetString(Convert.FromBase64String(masterKey)).PublicKeyFromBase64()))
				};

				using (var httpClient = new HttpClient())
				{
					httpClient.DefaultRequestHeaders.Add("Authorization", token);
					string body = JsonConvert.SerializeObject(new { Data = data, GroupName = groupName, SignatureStatus = signatureStatus });
					HttpResponseMessage response = httpClient.PostAsync(target, new StringContent(body, Encoding.UTF8, "application/json")).Result;
					httpResult = response.Content.ReadAsStringAsync().Result;
					response.EnsureSuccessStatusCode();
				}
				return httpResult;
			}
			catch (Exception e)
			{
				error = new Error();
				error.Source = $"{Assembly.GetExecutingAssembly().GetName().Name} - {nameof(DocumentSignatureTools)}";
				error.Message = "Hubo un error en el servicio de documentos legales.";
				error.TechMessage = $"{(e.InnerException ?? e).Message} - Respuesta API: {httpResult}";
				return JsonConvert.SerializeObject(error);
			}
		}
	}
}
