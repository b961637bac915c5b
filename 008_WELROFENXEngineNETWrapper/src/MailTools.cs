/*
 * Sends HTML email over SMTP, with recipients, copies and Base64 attachments passed as plain
 * strings, and lists the SMTP server names configured in an XML file. SendMail reports success
 * through its return value and puts the exception message in messageError on failure. Enumerating
 * the object reads the Name attribute of each top-level element in DataSources\SmtpServers.xml
 * under XmlConfigFilePath.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Runtime.InteropServices;
using System.Threading;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using WELROFEN.XEngineNETWrapper.DataContracts;
namespace WELROFEN.XEngineNETWrapper
{
	/// <summary>
	/// Description of MailTools.
	/// </summary>
	[ComVisible(true), ClassInterface(ClassInterfaceType.None)]
	public class MailTools:IMailTools, IEnumerable
	{
		public string XmlConfigFilePath { get; set; }
		public bool SendMail(string smtpServerName,
		                     int smtpPort,
		                     bool smtpUseSsl,
		                     string mailToReceipts,
		                     string mailCcReceipts,
		                     string mailBccReceipts,
		                     string from,
		                     string subject,
		                     string message,
		                     string smtpUser,
		                     string smtpPassword,
		                     string jsonAttachments,
		                     out string messageError)
		{
			messageError = null;
			bool result = false;
			try
			{
				// Sets the es-MX culture on the calling thread, and it stays set after the method
				// returns.
				Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("es-MX");
				Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("es-MX");
				var client = new SmtpClient(smtpServerName, smtpPort) {
					Credentials = new NetworkCredential(smtpUser, smtpPassword),
					EnableSsl = smtpUseSsl
				};
				
				//Se recuperan receptores
				var mailMessage = new MailMessage();
				if (!string.IsNullOrEmpty(mailToReceipts))
				{
					// Addresses are separated by semicolons with empty pieces dropped, so
					// "one;;two;" adds two recipients; an invalid address makes Add throw and no
					// mail is sent.
					foreach (var to in mailToReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
						mailMessage.To.Add(to);
				}
				if (!string.IsNullOrEmpty(mailCcReceipts))
				{
					foreach (var to in mailCcReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
						mailMessage.CC.Add(to);
				}
				if (!string.IsNullOrEmpty(mailBccReceipts))
				{
					foreach (var to in mailBccReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
						mailMessage.Bcc.Add(to);
				}
				//se recuperan adjuntos
				if (!string.IsNullOrEmpty(jsonAttachments))
				{
					var serializer = new JavaScriptSerializer();
					// The JSON holds a list of MailAttachment with Base64 Content and a FileName;
					// the length limit is raised to Int32.MaxValue so large encoded files stay
					// within what the serializer accepts.
					serializer.MaxJsonLength = Int32.MaxValue;
					var mailAttachments = serializer.Deserialize<List<MailAttachment>>(jsonAttachments);
					foreach (var attachment in mailAttachments)
					{
						var ms = new MemoryStream(Convert.FromBase64String(attachment.Content));
						ms.Seek(0, SeekOrigin.Begin);
			        	mailMessage.Attachments.Add(new System.Net.Mail.Attachment(ms, attachment.FileName));
					}
				}
				mailMessage.From = new MailAddress(from);
				mailMessage.Subject = subject;
				mailMessage.Body = message;
				mailMessage.IsBodyHtml = true;
				client.SendCompleted += (s, e) => {
					mailMessage.Dispose();
				};
		        // TLS 1.2 is set process-wide before the synchronous Send.
		        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
				client.Send(mailMessage);
				result = true;
			}
			catch (Exception ex)
			{
				messageError = ex.Message;
			}
			return result;
		}
		
		public IEnumerator GetEnumerator()
		{
			// With no path set, the application base directory is used and stored back into
			// XmlConfigFilePath.
			if(string.IsNullOrEmpty(XmlConfigFilePath))
				XmlConfigFilePath = AppDomain.CurrentDomain.BaseDirectory;
			var xmlDoc = XElement.Load(Path.Combine(XmlConfigFilePath,@"DataSources\SmtpServers.xml"));
			var serversEl = from el in xmlDoc.Elements() select el;
			List<string> result = new List<string>();
			foreach (var server in serversEl)
			{
				// A server element without a Name attribute makes Attribute return null, so this
				// line throws.
				result.Add(server.Attribute("Name").Value);
			}
			return result.GetEnumerator();
		}
	}
}
