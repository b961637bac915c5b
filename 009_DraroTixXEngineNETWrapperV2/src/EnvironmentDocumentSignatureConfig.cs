namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Representa la información para uno de los ambientes de documentos (desarrollo o pruebas).
	/// </summary>
	public class EnvironmentDocumentSignatureConfig
	{
		/// <summary>
		/// Obtiene o establece un valor que indica si se usará el token de acceso de otro servicio ya autenticado desde una aplicación web o de otro servicio.
		/// </summary>
		public bool IsAccessTokenFromWebApp { get; set; }
		/// <summary>
		/// Obtiene o establece el token de acceso.
		/// </summary>
		public string AppKeyToken { get; set; }
		/// <summary>
		/// Obtiene o establece la ruta del archivo personalizado de documentos.
		/// </summary>
		public string CustomDocumentsFilePath { get; set; }
		/// <summary>
		/// Obtiene o establece la URL encriptada del servicio web de documentos legales.
		/// </summary>
		public string UrlAppLegalDocuments 
		{ 
			// Each read builds a new CryptoTools and decrypts again; an unset field makes
			// Convert.FromBase64String throw on null.
			get
			{
				CryptoTools cryptoTools = new CryptoTools();
				// The ciphertext must come from EncryptTextWithAES with the same registry value
				// name, or decryption fails or yields garbage.
				return cryptoTools.DecryptTextWithAES("LegalDocumentsTokenPrivateKey", _urlAppLegalDocuments);
			} 
			// The setter stores the value as given, so the JSON must hold the Base64 ciphertext,
			// not the plain URL.
			set { _urlAppLegalDocuments = value; } 
		}
		/// <summary>
		/// Obtiene o establece la URL encriptada base del servicio authentication y crypto.
		/// </summary>
		public string UrlBaseCryptoService 
		{ 
			get
			{
				CryptoTools cryptoTools = new CryptoTools();
				return cryptoTools.DecryptTextWithAES("LegalDocumentsTokenPrivateKey", _urlBaseCryptoService);
			} 
			set { _urlBaseCryptoService = value; }
		}
		/// <summary>
		/// Obtiene o establece la URL encriptada base del servicio de documentos legales.
		/// </summary>
		public string UrlBaseLegalDocuments 
		{ 
			get
			{
				CryptoTools cryptoTools = new CryptoTools();
				return cryptoTools.DecryptTextWithAES("LegalDocumentsTokenPrivateKey", _urlBaseLegalDocuments);
			} 
			set { _urlBaseLegalDocuments = value; }
		}
		/// <summary>
		/// Obtiene o establece un valor que indica que se usará un archivo personalizado de documentos.
		/// </summary>
		public bool UseCustomDocumentsFile { get; set; }
		
		/// <summary>
		/// Json.NET fills these fields through the public setters; the getters return decrypted
		/// text.
		/// </summary>
		string _urlAppLegalDocuments;
		string _urlBaseCryptoService;
		string _urlBaseLegalDocuments;
	}
}
