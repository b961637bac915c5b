/*
 * Seals and signs XML documents in the CFDI flow and validates XML against XSD files.
 * ApplySealToDocument derives an original string by XSLT (TransformXml), signs it with an
 * encrypted key file (GetDigitalSeal), and reads the certificate (GetCertificado). It folds any
 * failure into the response's ErrorMessage. ApplySignToDocument uses Chilkat to merge the .cer and
 * .key into a PFX, loads that as an X509Certificate2, and has SignXmlFile embed an enveloped
 * XML-DSig signature. Keys, certificates and stylesheets are read from their paths on every call,
 * and nothing is kept between calls.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Xsl;
using WELROFEN.XEngineNETWrapper.DataContracts;

namespace WELROFEN.XEngineNETWrapper
{

	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	public class XmlTools : IXmlTools
	{
        /// <summary>
        /// Regresa la cadena original y la sellada de acuerdo al xml dado.
        /// </summary>
        /// <param name="xmlToSeal">Xml a sellar.</param>
        /// <param name="xsltTransformFile">Ruta del archivo xslt.</param>
        /// <param name="pathKeyFile">Ruta del archivo de la llave.</param>
        /// <param name="pathCerFile">Ruta del archivo del cértificado.</param>
        /// <param name="keyFilePassword">Contraseña de la llave privada.</param>
        /// <param name="documentType">Requerido para distinguir si es cfdi o retenciones.</param>
        /// <param name="xmlCfdiVersion">Requerido para distinguir la version de Cfdi 3.2 o 3.3.</param>
        public SealDocumentResponse ApplySealToDocument(string xmlToSeal, string xsltTransformFile, string pathKeyFile, string pathCerFile, string keyFilePassword, int documentType = 0, string xmlCfdiVersion = "3.2")
        {
            // Log lines build up in memory and are written once, in the finally block, whether
            // sealing succeeded or not.
            StringBuilder sbLog = new StringBuilder();
            var response = new SealDocumentResponse();
            try
            {
                sbLog.AppendLine(string.Format("Llamada a método ApplySealToDocument - {0}", DateTime.Now));
                var xDocumentToSeal = XDocument.Parse(xmlToSeal);
                sbLog.AppendLine("Parsea cadena XML");

                // For any documentType other than 83, the caller's version only selects the
                // namespace: "4.0" picks cfd/4, and anything else picks cfd/3. The version
                // actually used for signing is then read from the Comprobante element's version
                // attribute, matched case-insensitively.
                if (documentType != 83)
                {
                    var @namespace = (XNamespace)string.Format("http://www.sat.gob.mx/cfd/{0}", xmlCfdiVersion.Equals("4.0") ? "4" : "3");
                    // If the root is not Comprobante in that namespace, or it has no version
                    // attribute, the resulting exception lands in ErrorMessage. If both Version
                    // and version are present, SingleOrDefault throws.
                    var attr = xDocumentToSeal.Element(@namespace + "Comprobante").Attributes().SingleOrDefault(xa => string.Equals(xa.Name.LocalName, "version", StringComparison.InvariantCultureIgnoreCase));
                    xmlCfdiVersion = attr.Value;
                    sbLog.AppendLine("Obtiene versión del XML a sellar");
                }
                else
                {
                    // With documentType 83, the caller's value is kept only when it is "4.0";
                    // anything else is forced to "3.2", which selects the first signing OID in
                    // GetDigitalSeal.
                    if (!xmlCfdiVersion.Equals("4.0")) xmlCfdiVersion = "3.2";
                }

                // The XSLT output is the original string. Entity references for &, < and > are
                // turned back into the literal characters so the signed bytes contain them; for
                // example, A&amp;B becomes A&B.
                response.OriginalString = TransformXml(xDocumentToSeal.ToString(), xsltTransformFile);
                response.OriginalString = response.OriginalString.Replace("&amp;", "&");
                response.OriginalString = response.OriginalString.Replace("&lt;", "<");
                response.OriginalString = response.OriginalString.Replace("&gt;", ">");
                sbLog.AppendLine(string.Format("Obtiene cadena original: {0}", response.OriginalString));

                var certifyNumber = string.Empty;
                var issuer = string.Empty;
                var subjectName = string.Empty;
                sbLog.AppendLine("Datos de entrada:");
                sbLog.AppendLine(string.Format("Path Key File: '{0}'", pathKeyFile));
                sbLog.AppendLine(string.Format("Path Cer File: '{0}'", pathCerFile));

                // certifyNumber, issuer and subjectName stay empty unless GetDigitalSeal gets as
                // far as reading the certificate.
                response.DigitalSeal = GetDigitalSeal(response.OriginalString, pathKeyFile, pathCerFile, keyFilePassword, out certifyNumber, xmlCfdiVersion, out issuer, out subjectName);
                sbLog.AppendLine("Obtiene sello de documento");
                // Certify holds the whole .cer file as Base64, read separately from the
                // X509Certificate2 used for the number, issuer and subject.
                response.Certify = GetCertificado(pathCerFile);
                response.CertifyNumber = certifyNumber;
                response.Issuer = issuer;
                response.Subject = subjectName;

                sbLog.AppendLine(string.Format("Sello: {0}", response.DigitalSeal));
                sbLog.AppendLine(string.Format("Certificado: {0}", response.Certify));
                sbLog.AppendLine(string.Format("N° Certificado: {0}", certifyNumber));
                sbLog.AppendLine(string.Format("Emisor: {0}", issuer));
                sbLog.AppendLine(string.Format("Asunto: {0}", subjectName));                
            }
            catch (Exception ex)
            {
                // No exception escapes. The caller gets the response with ErrorMessage set, one
                // level of inner message appended after " - ", and whatever fields were filled
                // before the failure, such as OriginalString.
                response.ErrorMessage = ex.Message;
                if (ex.InnerException != null)
                {
                    response.ErrorMessage += " - " + ex.InnerException.Message;
                }
                sbLog.AppendLine(string.Format("Ocurrió un error: {0}", response.ErrorMessage));
            }
            finally
            {
                // The log file is deleted and recreated on each call, so it holds only the latest
                // call's log. An I/O failure here is not caught, unlike failures inside the try
                // block.
                const string logFilePath = @"C:\Velrilor\ComercialSP\bin\Wrapper_XmlToolsLog.txt";
                if (File.Exists(logFilePath))
                {
                    File.Delete(logFilePath);
                }

                File.AppendAllText(logFilePath, sbLog.ToString(), Encoding.UTF8);
            }

            return response;
        }

        /// <summary>
        /// Regresa la cadena original, documento xslt usado para generación.
        /// </summary>
        /// <param name="xmlToParse">Xml a sellar.</param>
        /// <param name="xsltTransformFile">Ruta del archivo xslt.</param>
        public string GetTfdOriginalString(string xmlToParse, string xsltTransformFile)
        {
            // Only the cfd/3 namespace is searched, and the last node of Complemento is taken as
            // the part to transform. With no Complemento the result is an empty string; a missing
            // Comprobante root throws.
            var tfdOriginalString = string.Empty;
            var @namespace = (XNamespace)"http://www.sat.gob.mx/cfd/3";

            var xdoc = XDocument.Parse(xmlToParse);

            if (xdoc != null)
            {
                var complemento = xdoc.Element(@namespace + "Comprobante").Element(@namespace + "Complemento");
                if (complemento != null)
                {
                    tfdOriginalString = this.TransformXml(complemento.LastNode.ToString(), xsltTransformFile);
                }
            }

            return tfdOriginalString;
        }

        /// <summary>
        /// Valida un xml contra uno o varios documentos xsd.
        /// </summary>
        /// <param name="xmlString">Xml a revisar.</param>
        /// <param name="schemas">Ruta de los xsd a usar.</param>
        public string ValidateXmlVsXsd(string xmlString, string schemas)
        {
            try
            {
                // Both culture settings are left on the calling thread after the call returns, and
                // they also shape the framework messages returned below.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("es-MX");
                var schemaSet = new XmlSchemaSet();
                // schemas is a '|'-separated list of XSD locations, each added with a null target
                // namespace; for example, "a.xsd|b.xsd" adds two schemas.
                var schemasArray = schemas.Split('|');
                foreach (var schema in schemasArray)
                {
                    schemaSet.Add(null, schema);
                }

                var xDocument = XDocument.Parse(xmlString);

                // Validation stops at the first error because the handler throws and the catch
                // returns that message. Parse or schema-load failures come back the same way, and
                // success returns the fixed text "XML Válido".
                xDocument.Validate(schemaSet, ValidationEventHandler);

                return "XML Válido";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private void ValidationEventHandler(object sender, ValidationEventArgs e)
        {
            // Only error events throw, and their message becomes the return value; warnings are
            // ignored.
            if (Enum.TryParse(e.Severity.ToString(), out XmlSeverityType type))
            {
                if (type == XmlSeverityType.Error)
                {
                    throw new Exception(e.Message);
                }
            }
        }

        private string TransformXml(string xmlString, string xsltFileName)
        {
            // The stylesheet is loaded and compiled on every call. ConformanceLevel.Auto with no
            // XML declaration lets a stylesheet that emits plain text come back as a bare string.
            using (StringReader stringReader = new StringReader(xmlString))
            using (XmlReader xmlReader = XmlReader.Create(stringReader))
            using (StringWriter stringWriter = new StringWriter())
            {
                var settings = new XmlWriterSettings();
                settings.OmitXmlDeclaration = true;
                settings.ConformanceLevel = ConformanceLevel.Auto;
                settings.CloseOutput = false;
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter, settings))
                {
                    var xslCompiledTransform = new XslCompiledTransform();
                    xslCompiledTransform.Load(xsltFileName);
                    xslCompiledTransform.Transform(xmlReader, xmlWriter);
                    return stringWriter.ToString();
                }
            }
        }

        private string GetDigitalSeal(string originalString, string pathKeyFile, string pathCerFile, string keyFilePassword, out string certifyNumber, string cfdiVersion, out string issuerName, out string subject)
        {
            string digitalSeal;
            certifyNumber = string.Empty;
            issuerName = string.Empty;
            subject = string.Empty;
            try
            {
                // The password is copied character by character into a SecureString, the form the
                // key decoder takes it in.
                var securePassword = new SecureString();
                securePassword.Clear();
                foreach (var letter in keyFilePassword.ToCharArray())
                {
                    securePassword.AppendChar(letter);
                }

                var privateKeyBytes = File.ReadAllBytes(pathKeyFile);
                // A null result from the decoder is reported as a wrong key password.
                var privateKey = OpenSslKey.DecodeEncryptedPrivateKeyInfo(privateKeyBytes, securePassword);
                if (privateKey == null)
                {
                    throw new Exception("Contraseña de llave de certificado incorrecto");
                }
                byte[] signature = null;
                // Only the exact version "3.2" uses the first OID; "3.3", "4.0" or any other value
                // uses the second.
                if (cfdiVersion.Equals("3.2"))
                {
                    signature = privateKey.SignData(Encoding.UTF8.GetBytes(originalString), "1.3.14.3.2.26");
                }
                else
                {
                    signature = privateKey.SignData(Encoding.UTF8.GetBytes(originalString), "2.16.840.1.101.3.4.2.1");
                }

                var x509Certificate = new X509Certificate2(pathCerFile);

                // SerialNumber is a hex string, and HexToString turns its byte pairs into UTF-8
                // text, so "3030" comes back as "00".
                certifyNumber = HexToString(x509Certificate.SerialNumber);
                issuerName = x509Certificate.Issuer;
                subject = x509Certificate.Subject;
                digitalSeal = Convert.ToBase64String(signature);
            }
            catch (Exception ex)
            {
                // Every failure, including a wrong password, is rethrown with a fixed prefix and
                // only the original message; the original exception is not kept as InnerException.
                throw new Exception(string.Format("Ocurrio un error al crear sello digital: {0}", ex.Message));
            }

            return digitalSeal;
        }

		private static string HexToString(string hex)
		{
			// Needs an even-length hex string: with length 5, the pass at index 4 calls
			// Substring(4, 2), which runs past the end and throws.
			var data = new byte[hex.Length / 2];
			for (var index = 0; index < hex.Length; index += 2)
			{
				var byteValue = hex.Substring(index, 2);
				data[index / 2] = byte.Parse(byteValue, NumberStyles.HexNumber);
			}
			return Encoding.UTF8.GetString(data);
		}

		private string GetCertificado(string pathCerFile)
		{
			var certificado = string.Empty;
			try
			{
				// The .cer file is read whole and Base64 encoded; any read failure is rethrown
				// with a prefix.
				certificado = Convert.ToBase64String(File.ReadAllBytes(pathCerFile));
			}
			catch (Exception ex)
			{
				throw new Exception(string.Format("Ocurrio un error al obtener el certificado: {0}", ex.Message));
			}

			return certificado;

		}

        /// <summary>
        /// Returns the signed XML as Base64, or null with errorMessage set. The one password both
        /// opens the .key and protects the temporary PFX, which is how X509Certificate2 gets a
        /// certificate with its private key.
        /// </summary>
        public string ApplySignToDocument(string xmlToSign, string pathCerFile, string pathKeyFile, string keyFilePassword, out string errorMessage)
        {
            try
            {
                var cerFileBytes = File.ReadAllBytes(pathCerFile);
                var keyFileBytes = File.ReadAllBytes(pathKeyFile);
                // On success the helpers leave errorMessage null.
                var pfxCertificateBytes = CreatePfxCertificate(cerFileBytes, keyFileBytes, keyFilePassword, out errorMessage);
                var certificate = new X509Certificate2(pfxCertificateBytes, keyFilePassword, X509KeyStorageFlags.DefaultKeySet);
                var xmlDocumentSigned = SignXmlFile(xmlToSign, certificate);

                return GetXmlSigned(xmlDocumentSigned);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
            }

            return null;
        }

        private byte[] CreatePfxCertificate(byte[] bytesCer, byte[] bytesKey, string keyFilePassword, out string errorMessage)
        {
            // The temp path is chosen first; the file exists only between the export and the
            // delete below.
            var pathPfxFile = GetNewTempPathPfx();
            var privateKey = ComposePrivateKeyComponent(bytesKey, keyFilePassword, out errorMessage);
            byte[] certificate = null;

            // Each step stops at the first non-blank error and returns null instead of PFX bytes.
            if (!string.IsNullOrWhiteSpace(errorMessage))
                return certificate;

            var certificateComponent = ComposeCertificateComponent(bytesCer, privateKey, out errorMessage);

            if (!string.IsNullOrWhiteSpace(errorMessage))
                return certificate;

            // The PFX is written to disk under the key password, read back into memory, and then
            // deleted; if the export fails, Chilkat's LastErrorText becomes the error.
            if (certificateComponent.ExportToPfxFile(pathPfxFile, keyFilePassword, true))
            {
                certificate = File.ReadAllBytes(pathPfxFile);
                File.Delete(pathPfxFile);
            }
            else
            {
                errorMessage = certificateComponent.LastErrorText;
            }
            return certificate;
        }

        private static Chilkat.PrivateKey ComposePrivateKeyComponent(byte[] bytesKey, string password, out string errorMessage)
        {
            errorMessage = null;
            var pkey = new Chilkat.PrivateKey();
            // A failed load still returns the PrivateKey object, with errorMessage set for the
            // caller to check.
            if (!pkey.LoadPkcs8Encrypted(bytesKey, password))
                errorMessage = pkey.LastErrorText;

            return pkey;
        }

        private static string GetNewTempPathPfx()
        {
            // A new GUID name on each call keeps concurrent calls from sharing a temp file.
            return $"{Path.GetTempPath()}/{Guid.NewGuid()}.tmp";
        }

        private static Chilkat.Cert ComposeCertificateComponent(byte[] bytesCert, Chilkat.PrivateKey privateKey, out string errorMessage)
        {
            errorMessage = null;
            var cert = new Chilkat.Cert();

            if (!cert.LoadFromBinary(bytesCert))
                errorMessage = cert.LastErrorText;

            // SetPrivateKey runs even after a failed load, so errorMessage holds the text of the
            // last step that failed.
            if (!cert.SetPrivateKey(privateKey))
                errorMessage = cert.LastErrorText;

            return cert;
        }

        private XmlDocument SignXmlFile(string xmlToSign, X509Certificate2 certificate)
        {
            // The cast needs the certificate's key to be exposed as an RSACryptoServiceProvider;
            // any other key type throws, and the caller reports that message.
            var rsaKey = (RSACryptoServiceProvider)certificate.PrivateKey;

            // Whitespace is not kept on load, so the digest covers the document as reparsed; a
            // null resolver means no external resources are fetched.
            var xmlDocumentToSign = new XmlDocument { PreserveWhitespace = false, XmlResolver = null };
            xmlDocumentToSign.LoadXml(xmlToSign);

            var signedXml = new SignedXml(xmlDocumentToSign) { SigningKey = rsaKey };

            // An empty Uri references the whole document, and the enveloped-signature transform
            // leaves the Signature element out of the digest, so it can be appended to the same
            // document afterwards.
            var reference = new Reference { Uri = "" };
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());

            signedXml.AddReference(reference);
            // KeyInfo is set only after signing, so it appears in the Signature XML but is not
            // covered by the digest.
            signedXml.ComputeSignature();

            var keyInfo = new KeyInfo();
            var keyInfoData = new KeyInfoX509Data(certificate);
            // KeyInfo carries the full certificate plus its issuer name and serial number, the
            // serial as the hex string X509Certificate2 gives.
            var x509IssuerSerial = new X509IssuerSerial
            {
                IssuerName = certificate.Issuer,
                SerialNumber = certificate.SerialNumber
            };

            keyInfoData.AddIssuerSerial(x509IssuerSerial.IssuerName, x509IssuerSerial.SerialNumber);
            keyInfo.AddClause(keyInfoData);

            signedXml.KeyInfo = keyInfo;

            var xmlDigitalSignature = signedXml.GetXml();

            if (xmlDocumentToSign.DocumentElement != null)
            {
                // The Signature is imported into this document and appended as the last child of
                // the root element.
                xmlDocumentToSign.DocumentElement.AppendChild(xmlDocumentToSign.ImportNode(xmlDigitalSignature, true));
            }

            // A leading XML declaration is dropped after signing; it lies outside the root, so the
            // signed content is unchanged.
            if (xmlDocumentToSign.FirstChild is XmlDeclaration)
            {
                xmlDocumentToSign.RemoveChild(xmlDocumentToSign.FirstChild);
            }

            return xmlDocumentToSign;
        }

        private string GetXmlSigned(XmlDocument xmlDocumentSigned)
        {
            // InnerXml, now without a declaration, is encoded in the platform default encoding and
            // returned as Base64.
            return Convert.ToBase64String(Encoding.Default.GetBytes(xmlDocumentSigned.InnerXml));
        }
    }
}
