namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Configuración para la firma de documentos.
	/// </summary>
	public class DocumentSignatureConfig
	{
		/// <summary>
		/// Obtiene o establece el ambiente activo.
		/// </summary>
		public string ActiveEnvironment { get; set; }
		/// <summary>
		/// Obtiene o establece los parámetros para el ambiente de desarrollo.
		/// </summary>
		public EnvironmentDocumentSignatureConfig TestDev { get; set; }
		/// <summary>
		/// Obtiene o establece los parámetros para el ambiente de pruebas.
		/// </summary>
		public EnvironmentDocumentSignatureConfig QA { get; set; }
	}
}
