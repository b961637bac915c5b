using Newtonsoft.Json;
using System;
using System.IO;
using System.Text;

namespace DraroTix.XEngineNETWrapperV2
{
	/// <summary>
	/// Clase para cargar la configuración de las librerías.
	/// </summary>
	public class Configuration
	{
		/// <summary>
		/// Obtiene o establece el identificador único de la aplicación.
		/// </summary>
		public string ApplicationId { get; set; }
		/// <summary>
		/// Obtiene o estable la configuración para la firma digital de documentos.
		/// </summary>
		public DocumentSignatureConfig DocumentSignature { get; set; }
		/// <summary>
		/// Cargar los parámetros del archivo de configuración.
		/// </summary>
		/// <param name="path">Ruta donde se ubica el archivo de configuración.</param>
		/// <returns>Regresa la configuración de XEngine como objeto.</returns>
		public static Configuration Load(string path)
		{
			// A missing file throws FileNotFoundException here rather than returning null; an
			// empty or "null" JSON file still yields null from the deserializer.
			if (File.Exists(path))
			{
				// Encoding.Default is the machine's ANSI code page, so a UTF-8 file with accented
				// text can read differently on another machine.
				string json = File.ReadAllText(path, Encoding.Default);
				return JsonConvert.DeserializeObject<Configuration>(json);
			}
			else
			{
				throw new FileNotFoundException("¡Archivo de configuración no encontrado!");
			}
		}
	}
}
