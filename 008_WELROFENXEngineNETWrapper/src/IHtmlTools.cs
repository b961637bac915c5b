/*
 * IDispatch interface for HTML helpers: inlining images as Base64, and converting an HTML file to
 * PDF with or without a converter location.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IHtmlTools
    {
        [DispId(1)]
        string ConvertHtmlImagesToBase64(string htmlToParse);
        /// <summary>
        /// The two ConvertHtmlToPdf overloads share a name but get separate DispIds, 2 and 3,
        /// because IDispatch identifies members by id.
        /// </summary>
        [DispId(2)]
        bool ConvertHtmlToPdf(string wkHtmlToPdfLocation, string htmlInputFile, string pdfOutputFile, out string errorMessage);
        [DispId(3)]
        bool ConvertHtmlToPdf(string htmlInputFile, string pdfOutputFile, out string errorMessage);
    }
}
