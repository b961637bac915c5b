using System.Runtime.InteropServices;
using WELROFEN.XEngineNETWrapper.DataContracts;


namespace WELROFEN.XEngineNETWrapper
{
    #region Interfaces
    /// <summary>
    /// Exposed to COM as dispatch-only, so callers bind by DispId. The optional parameters of
    /// ApplySealToDocument default to document type 0 and CFDI version "3.2" when the caller omits
    /// them. ApplySignToDocument returns its errors through errorMessage rather than by throwing.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IXmlTools
    {
        #region Methods

        /// <summary>
        /// Aplica sellado electrónico a documento XML.
        /// </summary>                
        [DispId(1)]
        SealDocumentResponse ApplySealToDocument(
            string xmlEncodedToSeal,
            string xsltTransformFile,
            string pathKeyFile,
            string pathCerFile,
            string keyFilePassword,
            int documentType = 0,
            string xmlCfdiVersion = "3.2");

        /// <summary>
        /// Obtiene la cadena original del TimbreFiscalDigital
        /// </summary>
        [DispId(2)]
        string GetTfdOriginalString(string xmlToParse, string xsltTransformFile);

        /// <summary>
        /// Valida un archivo XML versus su respectivo esquema
        /// </summary>
        [DispId(3)]
        string ValidateXmlVsXsd(string xmlString, string schemas);        

        /// <summary>
        /// Aplica sellado electrónico a documento XML.
        /// </summary> 
        /// <returns>La cadena QRCode y los errores en caso de que surgan por referencia en errorMessage.
        /// En el caso de usar eForma 10 y error, se registra el error directamente en el XML y no se regresa la variable error</returns>
        [DispId(4)]
        string ApplySignToDocument(string xmlEncodedToSign, string pathCerFile, string pathKeyFile, string keyFilePassword, out string errorMessage);

        #endregion
    }
    #endregion

}
