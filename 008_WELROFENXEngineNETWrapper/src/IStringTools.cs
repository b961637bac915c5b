using System;
using System.Runtime.InteropServices;
using WELROFEN.XEngineNETWrapper.DataContracts;

namespace WELROFEN.XEngineNETWrapper
{
    #region Interface
    /// <summary>
    /// Late-bound COM clients call these members by DispId, so existing ids must stay fixed; a new
    /// member needs a new unused id. The doc comments state the behaviour: invalid XML comes back
    /// unchanged from FormatXml, and a missing current time gives an empty string.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IStringTools
    {
        #region Methods
        /// <summary>
        /// Convierte una cadena a su representación como código QR
        /// </summary>
        /// <param name="stringToConvert">Cadena en Base64</param>
        /// <returns>Cadena QR en Base64</returns>        
        [DispId(1)]
        string ConvertStringtoQrCode(string stringToConvert);
        /// <summary>
        /// Convierte una cadena XML no identada a una XML Identado
        /// Debe ser una cadena válida, en caso contrario, la cadena se devolvera sin cambio alguno.
        /// </summary>
        /// <param name="unformattedXml">Cadena AXML a convertir</param>
        /// <returns>Cadena XML convertida. Si la cadena es inválida, se regresará sin cambio alguno.</returns>
        [DispId(2)]
        string FormatXml(string unformattedXml);

        /// <summary>
        /// Genera una cadena con la cordenada UTC específica de México.
        /// Este formato es necesario para la versión 3.3 del CFDI, en caso de que no se envie la Hora Actual se regresa una cadena vacia.
        /// </summary>
        /// <param name="datetime">Fecha actual</param>
        /// <returns>Cadena en formato UTC</returns>
        
        [DispId(3)]
        string GetDateTimeInUTCFormat(DateTime datetime);
        #endregion

    }
    #endregion
}
