/*
 * Prepares HTML for PDF output: it inlines local images as Base64 data URIs and renders an HTML
 * file to PDF, either with an external command-line converter or with the ABCpdf library. Both PDF
 * methods report failure through a false return and errorMessage instead of throwing.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using WebSupergoo.ABCpdf9;
using ClosedXML.Excel;
using System.Linq.Expressions;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
	/// <summary>
	/// Description of HtmlTools.
	/// </summary>
	[ComVisible(true), ClassInterface(ClassInterfaceType.None)]
	public class HtmlTools:IHtmlTools
	{
        public string ConvertHtmlImagesToBase64(string htmlToParse)
        {
            // The first pattern matches whole img tags, self-closing or not; the second takes the
            // double-quoted src attribute inside one tag.
            string pattern = "<img([\\w\\W]+?)/>|<img([\\w\\W]+?)>";
            string imgRegPattern = "src=\\\"([\\w\\W]+?)\\\"";
            MatchCollection matchList = Regex.Matches(htmlToParse, pattern);
            foreach (Match match in matchList)
            {
                Match m = Regex.Match(match.Value, imgRegPattern);
                if (m.Success)
                {
                    // Strips the src= prefix and the quotes, e.g. src="C:\img\logo.png" gives
                    // C:\img\logo.png; only paths that exist on disk are replaced.
                    string filePath = m.Value.Substring(m.Value.IndexOf("\"")).Replace("\"", "");
                    if (File.Exists(filePath))
                    {
                        FileInfo fi = new FileInfo(filePath);
                        string dataBase64 = Convert.ToBase64String(File.ReadAllBytes(filePath));
                        if (dataBase64 != "")
                        {
							// The image type comes from the extension without its dot, e.g. ".png"
							// gives data:image/png;base64,...; an empty file gives an empty string
							// and its path is left as is.
							string image = string.Format("data:image/{0};base64,{1}", fi.Extension.Replace(".", ""), dataBase64);
                            // Replaces every occurrence of the path in the whole HTML, not only
                            // inside this tag.
                            htmlToParse = htmlToParse.Replace(filePath, image);
                        }
                    }
                }
            }
            return htmlToParse;
        }
		public bool ConvertHtmlToPdf(string wkHtmlToPdfLocation, string htmlInputFile, string pdfOutputFile, out string errorMessage)
		{
			var result = false;
			try
			{
				errorMessage = null;
				var switches = string.Empty;
				
				// Letter pages with 5 mm margins; local file access lets the converter load images
				// and styles referenced by file path.
				switches += "--page-size Letter ";
				switches += "--disable-smart-shrinking ";
				switches += "--margin-right 5mm ";
				switches += "--margin-left 5mm ";
				switches += "--margin-top 5mm ";
				switches += "--margin-bottom 5mm ";
				switches += "--enable-local-file-access ";
				var procStartInfo =
					new ProcessStartInfo
					{
						CreateNoWindow = true,
						FileName = wkHtmlToPdfLocation,
						Arguments = switches + " \"" + htmlInputFile + "\" \"" + pdfOutputFile + "\"",
						UseShellExecute = false,
						RedirectStandardOutput = true										
					};
				using (var process = Process.Start(procStartInfo))
				{
					process?.WaitForExit();
					// Exit code 0 is success; otherwise the converter's standard output becomes
					// the exception message returned in errorMessage.
					if (process?.ExitCode == 0)
						result = true;
					else
						throw new Exception(process?.StandardOutput.ReadToEnd());
				}
			}
			catch(Exception ex)
			{
				errorMessage = ex.Message;
			}
			return result;
		}
		public bool ConvertHtmlToPdf(string htmlInputFile, string pdfOutputFile, out string errorMessage)
		{
			var result = false;
			errorMessage = null;
			try
			{
				using (Doc doc = new Doc())
				{
					doc.HtmlOptions.Engine = EngineType.MSHtml;
					// Five minutes (300000 ms) for the page to load.
					doc.HtmlOptions.Timeout = 5 * 60000;
					doc.Rect.Inset(0, 20);
					doc.SetInfo(0, "HostWebBrowser", "0");
					int theClonedPage = doc.AddImageUrl(@"file:///" + htmlInputFile.Replace(@"\", @"/"));
					// Adds pages while the rendered HTML still has content to flow, chaining each
					// new page from the previous one.
					while (true)
					{
						if (!doc.Chainable(theClonedPage)) break;
						doc.Page = doc.AddPage();
						theClonedPage = doc.AddImageToChain(theClonedPage);
					}
					// Page numbers start at 1, so the loop runs from 1 to PageCount inclusive.
					for(int i = 1; i<=doc.PageCount; i++)
					{
						doc.PageNumber = i;
						doc.Flatten();
					}
					doc.Save(pdfOutputFile);
				}
				result = true;
			}
			catch (Exception ex)
			{
				errorMessage = ex.Message;
			}
			return result;
		}
	}
}
