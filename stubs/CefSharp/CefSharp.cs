// Stand-in for CefSharp / CefSharp.WinForms (the Chromium browser control), which no package registry here serves.
// Only the members frmLoginCloudAccounting (007_SDKProNETWrapper) uses. The browser loads its address over HTTP,
// follows redirects and raises FrameLoadStart for every address a frame starts to load; it renders no page.
using System;
using System.Net;
using System.Threading;
using System.Windows.Forms;

namespace CefSharp
{
    public class CefSettings
    {
        public int RemoteDebuggingPort { get; set; }
    }

    public static class Cef
    {
        public static bool IsInitialized { get; private set; }

        public static bool Initialize(CefSettings settings)
        {
            if (IsInitialized) return false;
            IsInitialized = true;
            return true;
        }
    }

    public interface IFrame
    {
        void LoadUrl(string url);
    }

    public class FrameLoadStartEventArgs : EventArgs
    {
        public FrameLoadStartEventArgs(IFrame frame, string url)
        {
            Frame = frame;
            Url = url;
        }

        public IFrame Frame { get; }
        public string Url { get; }
    }
}

namespace CefSharp.WinForms
{
    /// <summary>
    /// The control is its own IFrame, so FrameLoadStart hands the browser itself as e.Frame; in
    /// CefSharp the frame is a separate object.
    /// </summary>
    public class ChromiumWebBrowser : Control, IFrame
    {
        private const int MaxRedirects = 10;
        private bool started;

        private string address;

        public ChromiumWebBrowser(string address)
        {
            this.address = address;
        }

        public event EventHandler<FrameLoadStartEventArgs> FrameLoadStart;

        public void LoadUrl(string url)
        {
            address = url;
            if (IsHandleCreated) new Thread(() => Navigate(url)) { IsBackground = true }.Start();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            // Like the real control, the first load starts once the control exists and Cef is initialized.
            if (!started && Cef.IsInitialized)
            {
                started = true;
                LoadUrl(address);
            }
        }

        private void Navigate(string url)
        {
            for (int i = 0; i <= MaxRedirects && url != null; i++)
            {
                address = url;
                RaiseFrameLoadStart(url);
                url = NextLocation(url);
            }
        }

        private static string NextLocation(string url)
        {
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(url);
                request.AllowAutoRedirect = false;
                request.Timeout = 10000;
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    int status = (int)response.StatusCode;
                    string location = response.Headers[HttpResponseHeader.Location];
                    if (status >= 300 && status < 400 && !string.IsNullOrEmpty(location))
                        return new Uri(new Uri(url), location).ToString();
                }
            }
            catch (WebException) { }
            catch (NotSupportedException) { }
            return null;
        }

        private void RaiseFrameLoadStart(string url)
        {
            var handler = FrameLoadStart;
            if (handler == null || IsDisposed) return;
            var args = new FrameLoadStartEventArgs(this, url);
            try
            {
                if (IsHandleCreated) Invoke((Action)(() => handler(this, args)));
            }
            catch (ObjectDisposedException) { }
            catch (InvalidOperationException) { }
        }
    }
}
