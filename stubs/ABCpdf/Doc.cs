// Stand-in for WebSupergoo.ABCpdf9.Doc (commercial, not served). It lays out the text of an HTML page
// (no styles, no images) on Letter pages through PdfPig; the HTML engine setting has no effect here. The text is
// drawn in DejaVu Sans (Debian's fonts-dejavu-core), which holds the accents and the euro sign of Spanish texts;
// where that file is missing, in Helvetica, which holds neither.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace WebSupergoo.ABCpdf9
{
    public enum EngineType { Default, MSHtml, Gecko }

    public class XHtmlOptions
    {
        public EngineType Engine { get; set; }
        public int Timeout { get; set; }
    }

    public class XRect
    {
        public double Left { get; set; }
        public double Bottom { get; set; }
        public double Right { get; set; }
        public double Top { get; set; }

        public void Inset(double x, double y)
        {
            Left += x; Right -= x; Bottom += y; Top -= y;
        }
    }

    public class Doc : IDisposable
    {
        private const double FontSize = 10, LineHeight = 12, PageWidth = 612, PageHeight = 792;
        private const string FontFile = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf";
        private readonly List<List<string>> _pages = new List<List<string>>();
        private readonly Dictionary<int, Queue<string>> _chains = new Dictionary<int, Queue<string>>();

        public XHtmlOptions HtmlOptions { get; } = new XHtmlOptions();
        public XRect Rect { get; } = new XRect { Right = PageWidth, Top = PageHeight };
        public int PageCount => _pages.Count;
        public int PageNumber { get; set; }
        /// <summary>
        /// Page and PageNumber are one value here; in ABCpdf, Page holds the object ID of the
        /// current page, not its 1-based number.
        /// </summary>
        public int Page { get => PageNumber; set => PageNumber = value; }

        /// <summary>
        /// All three arguments are ignored here, whereas ABCpdf writes the value into the document.
        /// </summary>
        public void SetInfo(int id, string type, string value)
        {
        }

        public int AddImageUrl(string url)
        {
            // file:///C:/x on Windows, file:////tmp/x for an absolute Unix path.
            var path = url.StartsWith("file:", StringComparison.OrdinalIgnoreCase) ? url.Substring(5).TrimStart('/') : url;
            if (!File.Exists(path)) path = "/" + path;
            // Only a local file is read, unlike ABCpdf, which also loads http and https addresses.
            var html = File.ReadAllText(path);
            if (PageCount == 0) Page = AddPage();
            var id = _chains.Count + 1;
            _chains[id] = new Queue<string>(Wrap(HtmlToText(html)));
            return Fill(id);
        }

        public bool Chainable(int id) => _chains.TryGetValue(id, out var rest) && rest.Count > 0;

        public int AddImageToChain(int id) => Fill(id);

        public int AddPage()
        {
            _pages.Add(new List<string>());
            return _pages.Count;
        }

        /// <summary>
        /// Does nothing here, whereas ABCpdf merges the current page's layers into its content.
        /// </summary>
        public void Flatten()
        {
        }

        public void Save(string path)
        {
            var builder = new PdfDocumentBuilder();
            var font = File.Exists(FontFile) ? builder.AddTrueTypeFont(File.ReadAllBytes(FontFile)) : builder.AddStandard14Font(Standard14Font.Helvetica);
            foreach (var lines in _pages)
            {
                var page = builder.AddPage(PageSize.Letter);
                for (var i = 0; i < lines.Count; i++)
                    page.AddText(lines[i], FontSize, new PdfPoint(Rect.Left, Rect.Top - (i + 1) * LineHeight), font);
            }
            File.WriteAllBytes(path, builder.Build());
        }

        public void Dispose()
        {
        }

        private int Fill(int id)
        {
            var rest = _chains[id];
            var lines = _pages[Page - 1];
            var room = (int)((Rect.Top - Rect.Bottom) / LineHeight);
            while (rest.Count > 0 && lines.Count < room) lines.Add(rest.Dequeue());
            return id;
        }

        private static string HtmlToText(string html)
        {
            var text = Regex.Replace(html, @"<(script|style|head)[\s\S]*?</\1>", "", RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<(br|/p|/div|/tr|/h\d|/li)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<[^>]+>", "");
            return WebUtility.HtmlDecode(text);
        }

        private IEnumerable<string> Wrap(string text)
        {
            // Glyphs of DejaVu Sans average a little over half the font size across.
            var perLine = Math.Max(1, (int)((Rect.Right - Rect.Left) / (FontSize * 0.6)));
            foreach (var raw in text.Split('\n').Select(l => Regex.Replace(l, @"\s+", " ").Trim()).Where(l => l.Length > 0))
            {
                var line = raw;
                while (line.Length > perLine)
                {
                    var cut = line.LastIndexOf(' ', perLine);
                    if (cut <= 0) cut = perLine;
                    yield return line.Substring(0, cut);
                    line = line.Substring(cut).TrimStart();
                }
                yield return line;
            }
        }
    }
}
