/*
 * Turns an XML request from the caller into a JSON call to a remote additional-resources service
 * and returns the service's reply text. GetAdditionalResource deserializes the outer XML with
 * FromXml, decodes its Base64 Body into the payload type chosen by DataType, and wraps it with
 * fixed product information. It then serializes the request to JSON and posts it to one of three
 * endpoints. Any exception along the way is caught and turned into a JSON
 * AdditionalResourcesResponse with ResultType "FAIL", so callers get a string back instead of an
 * exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace WELROFEN.XEngineNETWrapper
{
	/// <summary>
	/// Description of BritevexTools.
	/// </summary>
	[ComVisible(true), ClassInterface(ClassInterfaceType.None)]	
	public class BritevexTools:IBritevexTools
	{
		public string GetAdditionalResource(string requestResource)
		{
			var result = "";
			try
			{
				//recupera xml en memoria
				var wprequest = (ComercialAdditionalResourcesRequest) FromXml(
					requestResource, typeof(ComercialAdditionalResourcesRequest));
				
				//información adicional comun en recursos adicionales
				var req = new AdditionalResourcesRequest();
				// Every request carries these four key/value pairs: two come from the caller
				// (transmitter RFC and product version) and two are fixed.
				req.AdditionalInformation = new List<AdditionalInformation>();
				req.AdditionalInformation.Add(new AdditionalInformation(){Key = "RFC", Value = wprequest.RfcTransmitter});
				req.AdditionalInformation.Add(new AdditionalInformation(){Key = "Producto", Value = "ComercialSP"});
				req.AdditionalInformation.Add(new AdditionalInformation(){Key = "VersionProducto", Value = wprequest.ProductVersion});
				req.AdditionalInformation.Add(new AdditionalInformation(){Key = "TipoProducto", Value = "Aplicación"});
				
				//recupera cuerpo do soicitud de recurso adicional
				XmlSerializer xsSubmit = null;
				// Body is Base64 of an XML document; a malformed string makes FromBase64String
				// throw, which ends in the catch below as a FAIL response.
				using (var bodyStream = new MemoryStream(Convert.FromBase64String(wprequest.Body)))
				{
					// DataType selects the payload type. For example, "EXCHANGE_RATE" deserializes
					// the XML into ExchangeRateRequest (Date, Moneda). Any other value leaves
					// req.Body null, and the request is still sent with that DataType.
					switch (wprequest.DataType)
					{
						case "RFC":
							xsSubmit = new XmlSerializer(typeof(RFCVerificationRequest));
							req.Body = (RFCVerificationRequest) xsSubmit.Deserialize(bodyStream);
							break;
						case "EXCHANGE_RATE":
							xsSubmit = new XmlSerializer(typeof(ExchangeRateRequest));
							req.Body = (ExchangeRateRequest) xsSubmit.Deserialize(bodyStream);
							break;
						case "DATE":
							xsSubmit = new XmlSerializer(typeof(DateRequest));
							req.Body = (DateRequest) xsSubmit.Deserialize(bodyStream);
							break;
					}
				}
				req.DataType = wprequest.DataType;
				req.Token = wprequest.Token;
				req.Version = "1.0";
				//serializa a json
				var jsonBody = JsonConvert.SerializeObject(req);				
				//consume additional resources request
				string requestAdditionalResources;
				// Test mode chooses between two test endpoints by HasPayments; without test mode
				// the production endpoint is used and HasPayments is ignored.
				if (wprequest.TestMode)
				{
					if(!wprequest.HasPayments)
						requestAdditionalResources = "https://mazamitlafactura33.cfdi.com.mx/ServiciosAdicionales/api/Information";
					else
						requestAdditionalResources = "https://mazamitlapago33.cfdi.com.mx/ServiciosAdicionales/api/Information";
				}else{
					requestAdditionalResources = "https://serviciosadicionales.cfdi.com.mx/serviciosadicionales/api/Information";
				}
				
				var request = (HttpWebRequest)System.Net.WebRequest.Create(requestAdditionalResources);
				request.Method = "POST";
				request.ContentType = "application/json";
				// 10000 ms, so a service that takes longer than ten seconds causes a timeout
				// exception and a FAIL response.
				request.Timeout = 10000;
				using (var dataStream = new StreamWriter(request.GetRequestStream()))
				{
					if (!string.IsNullOrEmpty(jsonBody))
						dataStream.Write(jsonBody);
					dataStream.Flush();
					dataStream.Close();
				}
	            var response = (HttpWebResponse)request.GetResponse();
		        var responseStream = response.GetResponseStream();
		        if (responseStream != null)
		        {
					var dataStreamRead = new StreamReader(responseStream);
					result = dataStreamRead.ReadToEnd();
		        }else
		        	throw new Exception("El servicio de Britevex para recursos adicionales no está disponible");				
			}catch(Exception ex)
			{
				//construye objeto de respuesta
				var additionalResourcesResponse = new AdditionalResourcesResponse()
				{
					ResultList = new List<ResultList>(),
					ErrorMessages = new List<object>() {
						new ErrorMessage()
						{
							// "-1" marks a failure raised on this side. Detail looks at most two
							// levels down: inner A wrapping inner B gives B's message, inner A
							// alone gives A's, and no inner exception gives null.
							Code = "-1",
							Message = ex.Message,
							Detail = ex.InnerException==null?null:(ex.InnerException.InnerException ?? ex.InnerException).Message
						}
					},
					ResultType = "FAIL"
				};
				//regresa respuesta serializada
				result = JsonConvert.SerializeObject(additionalResourcesResponse);
			}
			return result;
		}
		/// <summary>
		/// Deserializes an XML string into the given type with XmlSerializer; with XmlResolver set
		/// to null the reader does not fetch external DTDs or entities referenced by the document.
		/// </summary>
		private object FromXml(string Xml, Type ObjType)
		{
			XmlSerializer ser = new XmlSerializer(ObjType);
			StringReader stringReader = new StringReader(Xml);
			XmlTextReader xmlReader = new XmlTextReader(stringReader);
			xmlReader.XmlResolver = null;
			object obj = ser.Deserialize(xmlReader);
			xmlReader.Close();
			stringReader.Close();
			return obj;
		}

		/// <summary>
		/// Outer XML shape read by FromXml; XmlSerializer maps elements to these property names, so
		/// renaming a property changes the XML it expects.
		/// </summary>
		public class ComercialAdditionalResourcesRequest
		{
			public string Body { get; set; }
			public string DataType { get; set; }
			public bool HasPayments { get; set; }
			public string ProductVersion { get; set; }
			public string RfcTransmitter { get; set; }
			public bool TestMode { get; set; }
			public string Token { get; set; }
		}
		
		/// <summary>
		/// JSON body sent to the service; Body is typed object so it can hold any of the three
		/// payload classes, and JsonConvert writes the runtime type's properties.
		/// </summary>
		[DataContract]
		public class AdditionalResourcesRequest
		{
			[DataMember]
			public List<AdditionalInformation> AdditionalInformation { get; set; }
			[DataMember]
			public object Body { get; set; }
			[DataMember]
			public string DataType { get; set; }
			[DataMember]
			public string Token { get; set; }
			[DataMember]
			public string Version { get; set; }
		}
		[DataContract]
		public class AdditionalInformation
		{
			[DataMember]
			public string Key { get; set; }
			[DataMember]
			public string Value { get; set; }
		}
		[DataContract]
		public class RFCVerificationRequest{
			[DataMember]
			public List<string> RFCList { get; set; }
		}
		
		[DataContract]
		public class ExchangeRateRequest{
			[DataMember]
			public DateTime Date { get; set; }
			[DataMember]
			public string Moneda { get; set; }
		}
		
		[DataContract]
		public class DateRequest{
			[DataMember]
			public string CodigoPostal { get; set; }
		}
		
		public class ResultList{
			public string ResponseType { get; set; }
			public DateTime ResponseValue { get; set; }
		}
		
		public class AdditionalResourcesResponse{
			public List<ResultList> ResultList { get; set; }
			public List<object> ErrorMessages { get; set; }
			public string ResultType { get; set; }
		}
		
		public class ErrorMessage{
			public string Code { get; set; }
			public string Message { get; set; }
			public string Detail { get; set; }
		}
	}
}
