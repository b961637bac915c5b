/*
 * Sends one HTTP or SOAP request and returns the response text, keeping a per-day text log of each
 * call, and separately probes for internet access on a background thread. CallWebService records
 * each step in a StringBuilder and appends it to a fixed log file in its finally block, so failed
 * calls are logged too. CheckInternet starts a thread that runs ConnectionCheck; callers poll
 * CheckInternetProcessCompleted and read InternetIsAvailable once it is true.
 */
using System;
using System.Net;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

namespace WELROFEN.XEngineNETWrapper
{
	/// <summary>
	/// Description of CommunicationTools.
	/// </summary>
	
	[ComVisible(true), ClassInterface(ClassInterfaceType.None)]	
	public class CommunicationTools : ICommunicationTools
	{
		
		/// <summary>
		/// Written by the background thread before CheckInternetProcessCompleted becomes true, so
		/// it should be read only after that flag is set.
		/// </summary>
		public bool InternetIsAvailable { get; set; }
		public bool CheckInternetProcessCompleted { get; set; }
		
		/// <summary>
		/// Returns the response body, or null when there is no response stream or the call fails;
		/// on failure errorMessage holds the exception message joined to the inner exception's
		/// message with " - ".
		/// </summary>
		public string CallWebService(string url, string body, string contentType, string soapAction, string method, out string errorMessage)
		{
			//Declaración de variables
			var file = new StringBuilder();
			errorMessage = null;
			string result = null;
			
			try
			{
				//De forma forzosa se deben habilitar los protocolos de seguridad más recientes para consumir servicios web sobre https
				ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
				
				//Se crea objeto HttpWebRequest para llamada al servicio
				var uri = new Uri(url);
				var service = ServicePointManager.FindServicePoint(uri);
				// Turning off Expect: 100-continue for this host makes the body go out with the
				// headers instead of waiting for a 100 Continue reply.
				service.Expect100Continue = false;
				file.AppendLine($"Llamada a método CallWebService - {DateTime.Now}");
				HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
				file.AppendLine($"Creación de objeto HttpWebRequest con URL {url}");
				if (string.IsNullOrEmpty(method)) method = "POST";
				request.Method = method;
				request.ContentLength = 0;
				request.ContentType = contentType;
				// -1 disables the timeout, so GetResponse waits as long as the server takes.
				request.Timeout = -1;				

				//Si existe acción SOAP, se añaden encabezados
				if (!string.IsNullOrEmpty(soapAction))
				{
					request.Headers.Add("SOAPAction", soapAction);
				}



				//Concatenación de cuerpo de mensaje
				if (!string.IsNullOrEmpty(body))
				{
					
					file.AppendLine($"El texto a enviar es el siguiente: {body}");
					// With a body the request uses chunked transfer encoding; without one no
					// request stream is opened at all.
					request.SendChunked = true;
					StreamWriter dataStream = new StreamWriter(request.GetRequestStream());
					dataStream.Write(body);
					file.AppendLine("Escribe texto a enviar en el objeto HttpWebRequest");
					dataStream.Flush();
					dataStream.Close();
				}
				else
				{
					file.AppendLine("El texto a enviar al servicio es inexistente");
				}
				
				//Obtención de respuesta
				HttpWebResponse response = (HttpWebResponse) request.GetResponse();
				Stream responseStream = response.GetResponseStream();
				file.AppendLine("Obtiene respuesta de la llamada al servicio");
				if (responseStream != null)
				{
					StreamReader dataStreamRead = new StreamReader(responseStream);
				
					//Obtención de respuesta en texto de servicio
					result = dataStreamRead.ReadToEnd();
					file.AppendLine($"La respuesta del servicio es: {result}");				
				}
				else
				{
					file.AppendLine("Respuesta inexistente");
				}				
			}
			catch(Exception ex)
			{
				errorMessage = ex.Message;
				if (ex.InnerException != null)
					errorMessage = errorMessage + " - " + ex.InnerException.Message;
				file.AppendLine($"Ocurrió un error: {errorMessage}");
			}
			finally
			{
				//Registra log
				file.AppendLine();
				var filePath = @"C:\Compac\ComercialSP\bin\Wrapper_CommunicationToolsLog.txt";
				// The log holds one day of calls: if the file's last access date, compared as
				// dd/MM/yyyy, is not today, the file is deleted before this call's entry is
				// appended.
				if (File.Exists(filePath) && File.GetLastAccessTime(filePath).ToString("dd/MM/yyyy") != DateTime.Now.ToString("dd/MM/yyyy"))
				{
					File.Delete(filePath);
				}
				File.AppendAllText(filePath, file.ToString(), Encoding.UTF8);
			}
			return result;
		}
		
		private bool CheckForInternetConnection()
		{
			try
			{
				// Opens the page with a 1000 ms timeout; any exception, including a timeout,
				// counts as no connection.
				using (var client = new CustomWebClient(1000))
				using (client.OpenRead("http://www.google.com"))
					return true;
			}
			catch
			{
				return false;
			}
		}

		public void CheckInternet()
		{
			CheckInternetProcessCompleted = false;
			// Returns at once; CheckInternetProcessCompleted is reset to false first so a poller
			// does not take the previous run's result as finished.
			var t = new Thread(()=>ConnectionCheck());
			t.Start();
		}

		private void ConnectionCheck()
		{
			InternetIsAvailable = CheckForInternetConnection();
			CheckInternetProcessCompleted = true;
		}
		internal class CustomWebClient : System.Net.WebClient
		{
			private int timeout;
			public int Timeout
			{
				get
				{
					return timeout;
				}
				set
				{
					timeout = value;
				}
			}
			
			public CustomWebClient()
			{
				timeout = 60000;
			}

			public CustomWebClient(int timeout)
			{
				this.timeout = timeout;
			}

			/// <summary>
			/// Applies the stored timeout (60000 ms by default) to each request this WebClient
			/// creates.
			/// </summary>
			protected override WebRequest GetWebRequest(Uri address)
			{
				var result = base.GetWebRequest(address);
				result.Timeout = timeout;
				return result;
			}
		}
	}
}
